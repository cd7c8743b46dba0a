-- Stand-in for an Optima company database (schema cdn), with the demo company's seed.
create schema cdn;
create table cdn.kontrahenci (knt_kntid serial primary key, knt_podmiottyp int not null default 1, knt_kod varchar(50) not null,
  knt_nazwa1 varchar(50), knt_nazwa2 varchar(50), knt_nazwa3 varchar(50), knt_nipkraj varchar(2), knt_nip varchar(20),
  knt_nippelny varchar(22), knt_ulica varchar(50), knt_kodpocztowy varchar(10), knt_miasto varchar(50), knt_kraj varchar(50));
create table cdn.defdokumenty (ddf_ddfid serial primary key, ddf_symbol varchar(10) not null, ddf_nieaktywna int not null default 0, ddf_numeracja varchar(100) not null);
create table cdn.magazyny (mag_magid serial primary key, mag_symbol varchar(20) not null);
create table cdn.formyplatnosci (fpl_fplid serial primary key, fpl_nazwa varchar(50) not null);
create table cdn.walnazwy (wna_wnaid serial primary key, wna_symbol varchar(3) not null);
create table cdn.towary (twr_twrid serial primary key, twr_kod varchar(50) not null, twr_nazwa varchar(255));
create table cdn.defatrybuty (dea_deaid serial primary key, dea_kod varchar(40) not null);
create table cdn.twratrybuty (twa_twaid serial primary key, twa_twrid int not null references cdn.towary, twa_deaid int not null references cdn.defatrybuty, twa_wartosctxt varchar(1024));
create table cdn.tranag (trn_trnid serial primary key, trn_ddfid int, trn_rodzaj int, trn_typdokumentu int, trn_numernr int, trn_numerpelny varchar(50),
  trn_numerobcy varchar(50), trn_bufor int, trn_dataope date, trn_datadok date, trn_datawys date, trn_typnb int, trn_podmiottyp int, trn_podid int,
  trn_podnipe varchar(22), trn_uwagi text, trn_magzrdid int, trn_fplid int, trn_waluta varchar(3));
create table cdn.traelem (tre_treid serial primary key, tre_trnid int not null references cdn.tranag, tre_twrid int, tre_twrkod varchar(50),
  tre_twrnazwa varchar(255), tre_ilosc numeric(15,4), tre_cena numeric(15,4));

insert into cdn.kontrahenci (knt_kntid, knt_kod, knt_nazwa1, knt_nip, knt_nippelny) values (1, '!NIEOKREŚLONY!', '!NIEOKREŚLONY!', '', '');
alter sequence cdn.kontrahenci_knt_kntid_seq restart with 2;
insert into cdn.defdokumenty (ddf_symbol, ddf_numeracja) values ('FA', '@numer/@rok');
insert into cdn.magazyny (mag_symbol) values ('MAGAZYN');
insert into cdn.formyplatnosci (fpl_nazwa) values ('gotówka'), ('przelew');
insert into cdn.walnazwy (wna_symbol) values ('PLN'), ('EUR');
insert into cdn.defatrybuty (dea_kod) values ('Kod Sokaris');
