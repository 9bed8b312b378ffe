Imports Xunit.Abstractions
Imports Xunit.Sdk

''' <summary>
''' Runs a class's tests in the order they are written, for tests that share the instrument
''' stand-in, whose memory Clear Memory empties.
''' </summary>
Public Class WrittenOrder
    Implements ITestCaseOrderer

    Public Function OrderTestCases(Of T As ITestCase)(ByVal testCases As IEnumerable(Of T)) As IEnumerable(Of T) Implements ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(c) c.TestMethod.Method.ToRuntimeMethod.MetadataToken)
    End Function
End Class
