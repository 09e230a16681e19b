' The forms, ActiveDoc and the console are shared by every test of an assembly: run them one after the other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
