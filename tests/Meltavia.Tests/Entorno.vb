' The program keeps its state in module globals, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
