#!/bin/sh
# Makes the sample SQL Server folders that the ADODB stand-in reads (see README): server 127.0.0.1
# with two POS databases, one Master database and one of neither kind, and the CONTROLLER
# database, reached under both server names the program uses. Usage: make-servers.sh FOLDER
set -e
rm -rf "$1" && mkdir -p "$1/127.0.0.1" "$1/db.controller.example,1090" && cd "$1"
ln -s "db.controller.example,1090" "sql.example,1090"
pos="create table Header (ID integer primary key, Total real);
create table Expenses (ID integer primary key, Amount real);
create table Config (HeadOffice_DB_Name text);
create table reports (ID integer primary key, Name text, Data blob);"
sqlite3 127.0.0.1/Branch1_POS.db "$pos
insert into Config values ('HeadOffice');
insert into reports (Name, Data) values ('Daily Sales', cast('old daily sales' as blob)), ('Z Report', cast('z report' as blob));"
sqlite3 127.0.0.1/Branch2_POS.db "$pos
insert into Config values (null);
insert into reports (Name, Data) values ('Daily Sales', cast('branch 2 daily sales' as blob)), ('X Report', cast('x report' as blob));"
sqlite3 127.0.0.1/HeadOffice.db "create table PostStk (ID integer primary key, Qty real);
create table TransactionsDetails (ID integer primary key, Qty real);
create table reports (ID integer primary key, Name text, Data blob);
insert into reports (Name, Data) values ('Stock Balance', cast('old stock balance' as blob)), ('Item List', cast('item list' as blob));"
sqlite3 127.0.0.1/Archive.db "create table Notes (ID integer primary key, Text text);"
sqlite3 "db.controller.example,1090/CONTROLLER.db" "create table BIN ([Master] blob, [POS] blob);
insert into BIN select zipfile('README.txt', 'Master build 2.1'), zipfile('README.txt', 'POS build 1.7');
create table MasterScript (ID integer primary key, Script text);
insert into MasterScript values (1, 'create table UpdateLog (Script int, Note text)'),
 (2, 'insert into UpdateLog values (2, ''Master stock level'')'), (3, 'alter table PostStk add MinQty real');
create table POSScript (ID integer primary key, Script text);
insert into POSScript values (1, 'create table UpdateLog (Script int, Note text)'),
 (2, 'insert into UpdateLog values (2, ''POS discount'')'), (3, 'alter table Header add Discount real');
create table VwFullReportMap (Name text, Data blob, IsPOSReport int, CompanyName text);
insert into VwFullReportMap values ('Daily Sales', cast('new daily sales' as blob), 1, 'HeadOffice'),
 ('Cash Drawer', cast('cash drawer' as blob), 1, 'HeadOffice'),
 ('Stock Balance', cast('new stock balance' as blob), 0, 'HeadOffice'),
 ('Transfers', cast('transfers' as blob), 0, 'HeadOffice'),
 ('Daily Sales', cast('other company sales' as blob), 1, 'OtherCo');"
