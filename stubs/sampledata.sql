-- Sample data standing in for what the rest of the BackOffice keeps: shops, sale modes, printers, one shop's saved setting
INSERT INTO productlevel VALUES (1, 'S01', 'Central Shop'), (2, 'S02', 'Airport Shop'), (3, 'S03', 'Riverside Shop <Pier 3>');
INSERT INTO salemode VALUES (1, 'Dine In'), (2, 'Take Away'), (3, 'Delivery <Rider>');
INSERT INTO printers VALUES (1, 'Kitchen Printer'), (2, 'Bar Printer <Upstairs>');
INSERT INTO kdssalemodesetting VALUES (1, 1, 7, 15, 3, 1, 2, 1, 1, 1, 0, 0, 0), (1, 2, 4, 8, 1, 0, 1, 2, 0, 0, 1, 1, 1);
