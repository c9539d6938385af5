' WinForms windows and the dialogs answered through xdotool need one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
