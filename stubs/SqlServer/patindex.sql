-- Stands in for Microsoft SQL Server's patindex(pattern, expression): where the pattern, with its % and _ wildcards,
-- first matches in the expression, counted from 1, or 0.
DELIMITER //
CREATE OR REPLACE FUNCTION patindex(pattern LONGTEXT, expression LONGTEXT) RETURNS INT DETERMINISTIC
BEGIN
    DECLARE i INT DEFAULT 1;
    IF expression NOT LIKE pattern THEN RETURN 0; END IF;
    IF LEFT(pattern, 1) <> '%' THEN RETURN 1; END IF;
    WHILE SUBSTRING(expression, i) NOT LIKE SUBSTRING(pattern, 2) DO
        SET i = i + 1;
    END WHILE;
    RETURN i;
END //
DELIMITER ;
