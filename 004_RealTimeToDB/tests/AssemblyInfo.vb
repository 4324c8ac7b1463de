' The tests share the window's registry key, the MariaDB test database and the display: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
