' The component's runs share one Excel stand-in and the forms' message loop: one test at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
