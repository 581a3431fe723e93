-- Tables and function of the sample report R01.
DROP TABLE IF EXISTS sales;
CREATE TABLE sales (
    id       serial PRIMARY KEY,
    dept     integer NOT NULL,
    category text NOT NULL,
    item     text NOT NULL,
    qty      integer NOT NULL,
    price    numeric(10, 2) NOT NULL
);
INSERT INTO sales (dept, category, item, qty, price) VALUES
    (10, '文具', 'ボールペン', 12, 120),
    (10, '文具', 'ノート', 5, 180),
    (10, '事務機器', 'ホチキス', 2, 850),
    (10, '事務機器', '電卓', 1, 1980),
    (20, '文具', '消しゴム', 30, 60);

-- Called by dbprocedure before the report: status 0 lets it go on, any other stops it with
-- the message.
CREATE OR REPLACE FUNCTION check_dept(p_dept integer, OUT status integer, OUT message text) AS $$
    SELECT CASE WHEN count(*) > 0 THEN 0 ELSE 1 END,
           CASE WHEN count(*) > 0 THEN 'ok' ELSE 'no sales for department ' || p_dept END
    FROM sales WHERE dept = p_dept
$$ LANGUAGE sql;
