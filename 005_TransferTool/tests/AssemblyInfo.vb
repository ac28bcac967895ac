' The jobs share the tool's module state (folders, user, transfer flags), so tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
