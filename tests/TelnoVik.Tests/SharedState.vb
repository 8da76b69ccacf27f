Imports Xunit

' The extension keeps its configuration, application and document in Shared state, so its tests
' run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
