' The forms share one display and one clipboard, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
