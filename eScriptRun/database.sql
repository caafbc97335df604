-- The site's MariaDB database (appSettings BackDB) and its user, who also reaches the data sources
-- the designer connects there.
CREATE DATABASE IF NOT EXISTS escriptrun;
CREATE USER IF NOT EXISTS 'escript'@'%' IDENTIFIED BY 'escript';
GRANT ALL ON escriptrun.* TO 'escript'@'%';
GRANT FILE ON *.* TO 'escript'@'%';
