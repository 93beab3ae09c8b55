CREATE TABLE orders (id INTEGER PRIMARY KEY, customer TEXT, note TEXT);
INSERT INTO orders VALUES (1, 'Café Noir', ' rush, "today" '), (2, 'Bakery', 'two' || char(13, 10) || 'lines'), (3, 'Mill', NULL);
CREATE VIEW orders_view AS SELECT id, customer, note FROM orders;
