' The tests share the database, the site and the stand-in's store: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
