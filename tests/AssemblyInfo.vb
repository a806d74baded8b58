' The library keeps real shared state (the factory's template list and current template, the
' library item registry, the error pusher thread), so test classes run one after another.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
