-- Tables that the Item wise Purchases screen reads; dates as text yyyy-MM-dd, branch codes single digits
create table branmast (brancode int primary key, brandesc varchar(40));
create table acmast (acctcode varchar(15) primary key, acctname varchar(60));
create table icitems (itemcode varchar(15) primary key, itemdesc varchar(60));
create table glmast (brancode int, vochtype varchar(3), vochno int, vochdate varchar(10), corrcode varchar(15), iscancel int);
create table ictran (brancode int, vochtype varchar(3), vochno int, vochdate varchar(10), itemcode varchar(15), qty float, rate float, iscancel int);
