' The tests share one database, so they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
