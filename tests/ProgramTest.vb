''' <summary>
''' Each test starts the program's main window afresh in the working folder that run.sh prepares,
''' with no settings saved and every dialog new.
''' </summary>
Public MustInherit Class ProgramTest
    Implements IDisposable

    Public Shared ReadOnly Top As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Public Shared ReadOnly Work As String = Path.Combine(Top, "run")

    Protected Sub New()
        Directory.SetCurrentDirectory(Work)
        ' Here the settings folder and each settings file beside it are plain names in Work.
        For Each saved In Directory.GetFileSystemEntries(Work, app_data_files_location & "*")
            If Directory.Exists(saved) Then Directory.Delete(saved) Else File.Delete(saved)
        Next
        Forget()
        Start_Program()
    End Sub

    ''' <summary>Disposes every form and starts the main window again, as a new start of the program does.</summary>
    Protected Sub Start_Program()
        Run(Sub()
                For Each p In GetType(MyProject.MyForms).GetProperties.Where(Function(x) GetType(Form).IsAssignableFrom(x.PropertyType))
                    p.SetValue(MyProject.Forms, Nothing)
                Next
                MyProject.Forms.Form1.Show()
            End Sub)
    End Sub

    Friend ReadOnly Property Forms As MyProject.MyForms
        Get
            Return MyProject.Forms
        End Get
    End Property

    ''' <summary>The grid of the selected tab; call it on the UI thread.</summary>
    Friend Function Grid() As DataGridView
        Return Forms.Form1.TabControl1.SelectedTab.Controls("MainDataGrid")
    End Function

    ''' <summary>Writes a data file in the working folder and returns its full path.</summary>
    Protected Function DataFile(ByVal name As String, ByVal ParamArray lines() As String) As String
        Dim file As String = Path.Combine(Work, name)
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Run(Sub() MyProject.Forms.Form1.Close())
    End Sub
End Class
