' The tests share the working folder, Console and 004's program folder: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
