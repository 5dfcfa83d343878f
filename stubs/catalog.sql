-- Stand-in catalogue for the SQL Server and Oracle stand-ins: MariaDB has neither SQL Server's
-- sysobjects nor Oracle's TAB, so these views serve them from information_schema for the session's
-- database. stubs/setup applies this file to each database it makes.
create or replace view sysobjects as select table_name as name, if(table_type = 'VIEW', 'V', 'U') as xtype from information_schema.tables where table_schema = database();
create or replace view tab as select table_name as tname, if(table_type = 'VIEW', 'VIEW', 'TABLE') as tabtype from information_schema.tables where table_schema = database();
