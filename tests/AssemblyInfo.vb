' The windows under test share one Xvfb display and the Windows Forms message loop, so the tests
' run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
