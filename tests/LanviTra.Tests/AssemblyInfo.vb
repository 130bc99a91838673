' LanviTra's singletons and the environment are process-wide: tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
