' The tests share static state (the settings file, the running Main form, the service stand-in's port): one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
