-- Part of the Oracle stand-in: Oracle's TRANSLATE, SUBSTRB and TO_DATE, which MariaDB lacks,
-- as stored functions for the forms that mclsVAL uses. Loaded by stubs/start.sh.
DELIMITER //

-- Each character of s found in f becomes the one at the same place in t, or is dropped when t is
-- shorter; NULL in, NULL out.
CREATE FUNCTION TRANSLATE(s VARCHAR(4000) CHARSET utf8mb4, f VARCHAR(4000) CHARSET utf8mb4,
                          t VARCHAR(4000) CHARSET utf8mb4) RETURNS VARCHAR(4000) CHARSET utf8mb4 DETERMINISTIC
BEGIN
  DECLARE r VARCHAR(4000) CHARSET utf8mb4 DEFAULT '';
  DECLARE i INT DEFAULT 1;
  DECLARE p INT;
  IF s IS NULL OR f IS NULL OR t IS NULL THEN RETURN NULL; END IF;
  WHILE i <= CHAR_LENGTH(s) DO
    SET p = LOCATE(SUBSTRING(s, i, 1) COLLATE utf8mb4_bin, f);
    IF p = 0 THEN SET r = CONCAT(r, SUBSTRING(s, i, 1));
    ELSEIF p <= CHAR_LENGTH(t) THEN SET r = CONCAT(r, SUBSTRING(t, p, 1));
    END IF;
    SET i = i + 1;
  END WHILE;
  RETURN r;
END//

-- The characters of s that lie whole within n bytes from byte p (0 counts as 1).
CREATE FUNCTION SUBSTRB(s VARCHAR(4000) CHARSET utf8mb4, p INT, n INT) RETURNS VARCHAR(4000) CHARSET utf8mb4 DETERMINISTIC
BEGIN
  DECLARE r VARCHAR(4000) CHARSET utf8mb4 DEFAULT '';
  DECLARE i INT DEFAULT 1;
  DECLARE b INT DEFAULT 1;
  IF s IS NULL THEN RETURN NULL; END IF;
  IF p < 1 THEN SET p = 1; END IF;
  WHILE i <= CHAR_LENGTH(s) AND b + LENGTH(SUBSTRING(s, i, 1)) <= p + n DO
    IF b >= p THEN SET r = CONCAT(r, SUBSTRING(s, i, 1)); END IF;
    SET b = b + LENGTH(SUBSTRING(s, i, 1));
    SET i = i + 1;
  END WHILE;
  RETURN r;
END//

-- TO_DATE(value, 'YYYYMMDD'); like Oracle's, it fails on a value that is not a real date.
CREATE FUNCTION TO_DATE(s VARCHAR(64), f VARCHAR(64)) RETURNS DATE DETERMINISTIC
BEGIN
  DECLARE d DATE;
  IF s IS NULL THEN RETURN NULL; END IF;
  IF UPPER(f) <> 'YYYYMMDD' THEN
    SIGNAL SQLSTATE '22007' SET MESSAGE_TEXT = 'ORA-01821: date format not recognized';
  END IF;
  SET d = STR_TO_DATE(s, '%Y%m%d');
  IF d IS NULL OR DATE_FORMAT(d, '%Y%m%d') <> s THEN
    SIGNAL SQLSTATE '22008' SET MESSAGE_TEXT = 'ORA-01843: not a valid date';
  END IF;
  RETURN d;
END//

DELIMITER ;
