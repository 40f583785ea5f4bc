' The program's state is global (Modcommon, ExClient, the repositories): test classes run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
