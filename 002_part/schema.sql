-- Tables and columns that Login.aspx.vb reads and writes, in T-SQL that SQLite also takes.
CREATE TABLE login9 (text nvarchar(50) NOT NULL, psw nvarchar(50) NOT NULL, webo bit NOT NULL DEFAULT 1,
    wiwwdeny decimal(18,0) NOT NULL DEFAULT 0);
CREATE TABLE syslog (dtime0 nvarchar(40), usr nvarchar(50), inout nvarchar(100), kl bit);
CREATE TABLE [is] (datt0 nvarchar(10), dvxo0 nvarchar(10), dpol0 nvarchar(10), dsk0 nvarchar(10), datisp0 nvarchar(10),
    dakka0 nvarchar(10));
CREATE TABLE vx (datt0 nvarchar(10), datish0 nvarchar(10), dapo0 nvarchar(10), dresol0 nvarchar(10), nashdat0 nvarchar(10),
    dkk0 nvarchar(10), dsnk0 nvarchar(10), dakka0 nvarchar(10));
CREATE TABLE vnu (datt0 nvarchar(10), dapo0 nvarchar(10), dsk0 nvarchar(10), datisp0 nvarchar(10), dakka0 nvarchar(10));
CREATE TABLE vxot1 (datres0 nvarchar(10), srok0 nvarchar(10));
CREATE TABLE vxot2 (datres0 nvarchar(10), srok0 nvarchar(10));
CREATE TABLE vnot1 (datres0 nvarchar(10), srok0 nvarchar(10));
CREATE TABLE vnot2 (datres0 nvarchar(10), srok0 nvarchar(10));
