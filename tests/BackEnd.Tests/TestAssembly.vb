' Tests share one X display, one registry folder and the stand-ins' instance folders: they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
