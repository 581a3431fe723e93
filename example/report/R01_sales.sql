SELECT category, item, qty, price, qty * price AS amount
FROM sales
WHERE dept = @p1
ORDER BY category, id
