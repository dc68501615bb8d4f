CREATE DATABASE sGKaraokeV21 ON (FILENAME = 'strDatabase\sGKaraokeV21.mdf'), (FILENAME = 'strDatabase\sGKaraokeV21_log.ldf') FOR ATTACH
