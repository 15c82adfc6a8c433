-- The stand-in's tables: each SQL Server audit database that the data layer names stands as a schema.
create schema if not exists MedAudDBRPOS7;
create table if not exists MedAudDBRPOS7.Med_Aud_Header (audit_rowid int, MAH_Tran_Desc varchar(100), mah_tran_flag varchar(10), mah_datetime timestamp);

create schema if not exists RPOSAUDITDB;
create table if not exists RPOSAUDITDB.MED_AUD_MASTER (aud_seq_id int, aud_tran_type varchar(100), aud_remarks varchar(255), aud_date timestamp);

create schema if not exists MedAudDBDE;
create table if not exists MedAudDBDE.MED_AUD_MASTER (aud_seq_id int, aud_tran_type varchar(100), aud_remarks varchar(255), aud_date timestamp);

create schema if not exists RPOS7TracDB;
create table if not exists RPOS7TracDB.Med_Aud_master (aud_seq_id int, auditlog varchar(100), Aud_Remarks varchar(255), aud_date timestamp);

create schema if not exists RPOSTracDB;
create table if not exists RPOSTracDB.Med_Aud_master (aud_seq_id int, auditlog varchar(100), Aud_Remarks varchar(255), aud_date timestamp);

create schema if not exists DETracDB;
create table if not exists DETracDB.Med_Aud_master (aud_seq_id int, auditlog varchar(100), Aud_Remarks varchar(255), aud_date timestamp);
