' The module keeps its state (tables, messages, the clipboard) in shared fields, as one program would.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
