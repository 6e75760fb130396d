Imports Xunit

' The upgrade code shares process-wide state (Messenger.Default, the log), so the test classes
' run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
