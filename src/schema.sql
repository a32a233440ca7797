create table miscDict ([key] varchar(100), keyvalue varchar(255));
create table machine (printkey varchar(100));
