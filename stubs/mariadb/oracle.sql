-- Stand-in for Oracle's built-in TO_NUMBER, which MariaDB lacks: text to a number, or ORA-01722.
DELIMITER //
CREATE OR REPLACE FUNCTION TO_NUMBER(strText VARCHAR2) RETURN DECIMAL(38,10) AS
BEGIN
  IF TRIM(strText) NOT REGEXP '^[-+]?([0-9]+[.]?[0-9]*|[.][0-9]+)$' THEN
    SIGNAL SQLSTATE '22018' SET MESSAGE_TEXT = 'ORA-01722: invalid number';
  END IF;
  RETURN CAST(strText AS DECIMAL(38,10));
END;
//
DELIMITER ;
