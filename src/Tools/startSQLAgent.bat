net start "SQLAgent$SQLEXPRESS"
