-- Stand-in for Optima's configuration database: the list of companies and their databases.
create schema cdn;
create table cdn.bazy (baz_bazid serial primary key, baz_nazwa varchar(50) not null, baz_nazwabazy varchar(128) not null);
insert into cdn.bazy (baz_nazwa, baz_nazwabazy) values ('DEMO', 'cdn_demo');
