' The program keeps its settings, library and log paths in shared state, so the tests run one
' at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
