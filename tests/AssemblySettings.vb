' Forms from several threads at once crash Mono's libgdiplus.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
