' One test at a time: the tests start WinForms, servers and the program itself, and Mono's
' Windows Forms doesn't take being started from several threads at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
