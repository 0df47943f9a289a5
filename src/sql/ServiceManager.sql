-- ServiceManager: the dealer's Service Manager database (named in SMinfo.ini), the tables that Star Comm exchanges.
CREATE TABLE SMexport (stock varchar(17), caryear varchar(4), carmake varchar(20), carfullmodel varchar(40), engine varchar(30),
    body varchar(30), odometer int, vin varchar(17), license varchar(10), carcomm varchar(100), color varchar(20), cyl varchar(4),
    action varchar(10), oldstock varchar(17), lname varchar(30), fname varchar(30), adr_no varchar(10),
    adr_stn varchar(40), zip varchar(10), city varchar(30), state char(2), h_phone varchar(20), w_phone varchar(20),
    custcomm varchar(100), ssn varchar(11));
CREATE TABLE SMimport (stock_no varchar(17), ronum varchar(10), roamt decimal(10, 2), rodate date, roseq char(2), rodescr varchar(50));
CREATE TABLE SMgetready (dor datetime, stock varchar(17), license varchar(10), egrreqby varchar(30), egrworkreq varchar(100));
