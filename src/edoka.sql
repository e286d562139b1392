-- The tables and procedures of the EDOKA database that EDKB04 reads and writes, for PostgreSQL
-- (reached through the SQL Server stand-in). Procedures are functions; their parameters carry the
-- names the service gives them, without @.
create schema if not exists dbo;
set search_path = dbo;

-- Kreditantrag wizard messages
create table edk_data (tgnummer varchar(20), status int, xmldata bytea);

-- Partner Stammdaten
create table partner (
    nrpar00 int primary key, idmsg00 text, bkpar00 text, kurzname_stamm text, validto timestamp,
    saldiert int, cdvsa00 int, azepl00 int, nrparad text,
    txadz011 text, txadz021 text, txadz031 text, txadz041 text, txadz051 text, txadz061 text, txadz071 text,
    txadz012 text, txadz022 text, txadz032 text, txadz042 text, txadz052 text, txadz062 text, txadz072 text,
    tsmut00 text, vdmuter text, nrbeu01 text, cdpaw00 text, nrnat01 int, nrdom00 int, gebgruenddat timestamp,
    name_formated text, steueridentahv text, zivilstand text, geschlecht text, bvg_versichert text,
    sector_id int, legal_form_id int, rate_intl_id int, rate_intl_date timestamp, boersenkotiert int);
create table partner_berechtigte_email_adresse (id serial primary key, partner_nr int, email_adresse varchar(100));
create table edoka_etmia0_data (
    id serial primary key, nrpar00 int, nrvrn00 int, cdidf00 text, nrspa00 int, bkmia00 text, nrbti00 int,
    nrtel00 text, nrtfx00 text, sabeu00 text, beeml00 text, cdmuter int, tsmut00 timestamp, dmerf00 timestamp, sarec00 int);
create table edoka_etvip0_data (
    id serial primary key, nrpar00 int, nrvrn00 int, nrvip00 int, dsmut00 timestamp, tsmut00 timestamp, sarec00 int);
create table partneradresse (
    id serial primary key, partnernr int, addr_obj_id int, adresstype int,
    erstellt_am timestamp, mutiert_am timestamp, aktiv int, mutierer int);
create table partner_rel (
    id serial primary key, person_nummer int, person_obj_id int, bp_person_rel_typ int, bp_nr int,
    erstellt_am timestamp, mutiert_am timestamp, mutierer int, gueltig_bis timestamp, aktiv int);

-- Adresse Stammdaten
create table partner_adresse (
    addr_obj_id int primary key, zeile1 text, zeile2 text, zeile3 text, zeile4 text, zeile5 text, zeile6 text, zeile7 text,
    titel_vorgestellt text, vorname_1 text, vorname_2 text, vorname_3 text, vorname_4 text, nachname text, firma text,
    namenzusatz text, ortzusatz text, co text, weiler text, strasse text, hausnr text,
    briefanrede1code text, briefanrede1 text, briefanrede2zeile1 text, briefanrede2zeile2 text,
    plz text, ort text, land int, laendercode int, banklagernd text, versandart text, beban01 text, beban02 text, ablaufdatum text);
create table partneremail_data (
    addr_obj_id int primary key, email text, erstellt_am timestamp, erstellt_von int,
    mutiert_am timestamp, mutiert_von int, aktiv int, ablaufdatum text);
create table nationalitaet (code text primary key, land int);
insert into nationalitaet values ('CH', 756), ('LI', 438), ('DE', 276), ('AT', 40), ('FR', 250), ('IT', 380), ('US', 840);

-- Contract master data
create table vv (
    nrvvg00 int primary key, validto timestamp, navvg00 text, nevvg00 text, nrprd00 int, beprdlg text,
    sarec00 text, txrbk00 text, nrpar00 int);
create table vvadresse (
    id serial primary key, nrvvg00 int, addr_obj_id int, adresstype int,
    erstellt_am timestamp, mutiert_am timestamp, aktiv int, mutierer int);

-- Verfuegungsrechte and EDK-Dokument Referenz
create table verfuegungsrecht (avq_auth_extl_ref text primary key, nrpar00 int, gueltig_bis date, dokumentid text);

-- LSV Stammdaten: archive documents, their info values ("InhaltId;Wert") and status history
create table dokument (dokumentid text primary key, dokumenttypnr int, nrpar00 int);
create table dokumentinfo_wert (id serial primary key, dokumentid text, inhalt text);
create table dokument_status (dokument_statusnr int primary key, status_bezeichnungnr int);
insert into dokument_status values (1, -2), (2, -3);
create table statushistory (id serial primary key, dokumentid text, status int, erstellt_am timestamp, meldung text);
-- sp_sendmail's outbox: there is no mail server.
create table mail_outbox (id serial primary key, email text, betreff text, meldung text, erstellt_am timestamp);

-- A country code to its number; an unknown code gives NULL.
create function sp_edkb04_get_nationalitaet(code varchar, out land varchar) as $$
    select land::varchar from dbo.nationalitaet where code = upper(trim($1)) $$ language sql;

-- Closes the partner.
create function sp_saldierter_partner(nrpar00 int) returns void as $$
    update dbo.partner set saldiert = 1 where nrpar00 = $1 $$ language sql;

-- The short name of each partner actively linked to the address, as Update_Partner builds it: the
-- name (bkpar00 without the place it appended after the last ', ') and the place of the partner's
-- first active address by adresstype, none when that place is empty.
create function sp_edkb04_update_kurzname(addrobjid varchar) returns void as $$
    update dbo.partner p set kurzname_stamm = regexp_replace(trim(p.bkpar00), ', [^,]*$', '') || coalesce(', ' || nullif(
        (select a.ort from dbo.partneradresse pa join dbo.partner_adresse a on a.addr_obj_id = pa.addr_obj_id
         where pa.partnernr = p.nrpar00 and pa.aktiv = 1 order by pa.adresstype limit 1), ''), '')
    where p.nrpar00 in (select partnernr from dbo.partneradresse where addr_obj_id = $1::int and aktiv = 1) $$ language sql;

create function sp_get_verfuegungsrechte_pro_partner(nrpar00 varchar)
    returns table (avq_auth_extl_ref text, nrpar00 int, gueltig_bis date, dokumentid text) as $$
    select avq_auth_extl_ref, nrpar00, gueltig_bis, dokumentid from dbo.verfuegungsrecht where nrpar00 = $1::int $$ language sql;

-- A date as the service sends it: yyyymmdd, yyyy-mm-dd, dd.mm.yyyy or mm/dd/yyyy.
create function to_gueltigbis(d varchar) returns date as $$
    select case when $1 ~ '^\d{1,2}\.\d{1,2}\.\d{4}$' then to_date($1, 'DD.MM.YYYY') else nullif(trim($1), '')::date end $$ language sql;

-- fnkt 0 sets the right's valid-until date; fnkt 1 ends the right as of that date.
create function sp_update_verfuegungsrecht(avq_auth_extl_ref varchar, gueltigbis varchar, fnkt int) returns void as $$
    update dbo.verfuegungsrecht set gueltig_bis = dbo.to_gueltigbis($2)
    where avq_auth_extl_ref = $1 and ($3 = 0 or gueltig_bis is null or gueltig_bis > dbo.to_gueltigbis($2)) $$ language sql;

create function sp_update_verfuegungsrecht_dokumentid(dokumentid varchar, avq_auth_extl_ref varchar, avq_auth_extl_ref1 varchar)
    returns void as $$
    update dbo.verfuegungsrecht set dokumentid = $1 where avq_auth_extl_ref in ($2, $3) $$ language sql;

-- Cancels the document: its history gets the cancelled status with the message.
create function sp_dokument_aufheben_nach_dokumentid(dokumentid varchar, meldung varchar) returns void as $$
    insert into dbo.statushistory (dokumentid, status, erstellt_am, meldung)
    select $1, dokument_statusnr, clock_timestamp(), $2 from dbo.dokument_status where status_bezeichnungnr = -3 $$ language sql;

create function sp_sendmail(email varchar, betreff varchar, meldung varchar) returns void as $$
    insert into dbo.mail_outbox (email, betreff, meldung, erstellt_am) values ($1, $2, $3, now()) $$ language sql;
