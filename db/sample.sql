-- Sample data: two inventories, a role that may create, approve and cancel documents and one that may not, four materials.
INSERT INTO productlevel VALUES (1, 'S01', 'Main Store'), (2, 'S02', 'Branch Store');
INSERT INTO staffrole VALUES (1, 'Manager', 1, 1, 1), (2, 'Clerk', 0, 0, 0);
INSERT INTO staffroleinventory VALUES (1, 1), (1, 2), (2, 1);
INSERT INTO staffs VALUES (1, 1, 'Somchai', 'Jaidee', 'admin'), (2, 2, 'Suda', 'Rakngan', 'suda');
INSERT INTO materials VALUES (1, 'M001', 'Rice 5 kg'), (2, 'M002', 'Fish sauce'), (3, 'M003', 'Sugar 1 kg'), (4, 'M004', 'Cooking oil');
INSERT INTO unitlarge VALUES (1, 'Bag'), (2, 'Bottle'), (3, 'Box');
INSERT INTO materialunit VALUES (1, 1, 180, 1), (2, 2, 25, 1), (2, 3, 290, 0), (3, 1, 30, 1), (4, 2, 55, 1);
INSERT INTO documenttype VALUES (57, 'Count stock', 0), (58, 'Adjust add', 1), (59, 'Adjust reduce', -1);
-- this month's opening stock: 10, 20, 30, 40 in each inventory
INSERT INTO stockopening SELECT p.productlevelid, m.materialid, DATE_FORMAT(CURDATE(), '%Y-%m-01'), 10 * m.materialid FROM productlevel p, materials m;
INSERT INTO stockcountconfig VALUES (1, 1), (1, 2), (1, 3), (2, 1), (2, 4);
INSERT INTO numberformat VALUES (1, '#,##0.00'), (2, '#,##0.00');
