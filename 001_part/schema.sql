-- Tables and columns that Login.aspx.vb reads and writes.
CREATE TABLE login9 (text varchar(50) NOT NULL, psw varchar(50) NOT NULL, webo boolean NOT NULL DEFAULT TRUE,
    wiwwdeny numeric NOT NULL DEFAULT 0, nono numeric NOT NULL DEFAULT 0);
CREATE TABLE syslog (dtime0 varchar(40), usr varchar(50), inout varchar(100), kl boolean);
CREATE TABLE ish (doppol1 varchar(255), ndoppol1 varchar(255), doppol2 varchar(255), ndoppol2 varchar(255),
    doppol3 varchar(255), ndoppol3 varchar(255), doppol4 varchar(255), ndoppol4 varchar(255),
    datt0 varchar(10), dvxo0 varchar(10), dpol0 varchar(10), dsk0 varchar(10), datisp0 varchar(10), dakka0 varchar(10));
CREATE TABLE vx (datt0 varchar(10), datish0 varchar(10), dapo0 varchar(10), dresol0 varchar(10), nashdat0 varchar(10),
    dkk0 varchar(10), dsnk0 varchar(10), dakka0 varchar(10));
CREATE TABLE vnu (datt0 varchar(10), dapo0 varchar(10), dsk0 varchar(10), datisp0 varchar(10), dakka0 varchar(10));
CREATE TABLE vxot1 (datres0 varchar(10), srok0 varchar(10));
CREATE TABLE vxot2 (datres0 varchar(10), srok0 varchar(10));
CREATE TABLE vnot1 (datres0 varchar(10), srok0 varchar(10));
CREATE TABLE vnot2 (datres0 varchar(10), srok0 varchar(10));
