' The tests share the registry, the files beside the libraries and the open windows: one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
