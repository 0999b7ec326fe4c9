' The library keeps its connections and settings in Shared members, and WebHost serves one request at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
