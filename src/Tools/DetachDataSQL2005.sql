IF DB_ID('sGKaraokeV21') IS NOT NULL EXEC sp_detach_db 'sGKaraokeV21'
