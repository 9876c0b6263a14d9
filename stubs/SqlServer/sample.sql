-- Sample data for the stand-in: two branches, three items, two parties, PUR and PRT vouchers
-- over a few dates in December 2026 and one in November, voucher PUR 5 cancelled
insert into branmast values (1, 'Head Office');
insert into branmast values (2, 'Branch Two');
insert into acmast values ('P001', 'Alpha Traders');
insert into acmast values ('P002', 'Beta Supplies');
insert into icitems values ('I001', 'Steel Bolt');
insert into icitems values ('I002', 'Copper Wire');
insert into icitems values ('I003', 'Paint Tin');
insert into glmast values (1, 'PUR', 1, '2026-11-20', 'P002', 0);
insert into glmast values (1, 'PUR', 2, '2026-12-02', 'P001', 0);
insert into glmast values (2, 'PUR', 3, '2026-12-05', 'P002', 0);
insert into glmast values (1, 'PRT', 4, '2026-12-07', 'P001', 0);
insert into glmast values (1, 'PUR', 5, '2026-12-08', 'P001', 1);
insert into ictran values (1, 'PUR', 1, '2026-11-20', 'I002', 3, 25, 0);
insert into ictran values (1, 'PUR', 2, '2026-12-02', 'I001', 10, 5, 0);
insert into ictran values (1, 'PUR', 2, '2026-12-02', 'I002', 4, 20, 0);
insert into ictran values (2, 'PUR', 3, '2026-12-05', 'I001', 6, 5.5, 0);
insert into ictran values (1, 'PRT', 4, '2026-12-07', 'I001', 2, 5, 0);
insert into ictran values (1, 'PUR', 5, '2026-12-08', 'I003', 100, 1, 1);
insert into ictran values (1, 'PUR', 5, '2026-12-08', 'I001', 50, 9, 1);
