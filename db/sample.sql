-- One registration of today for the example: patient P0001 (names encrypted with the key
-- clinic-key), dispense D0001 no. 1 of two lines, and the two herbs in stock. Loading it again
-- puts the dispense back to be dispensed: mariadb tcma < db/sample.sql
DELETE FROM dispense_history WHERE dispense_id = 'D0001';
DELETE FROM dispense_detail WHERE dispense_id = 'D0001';
DELETE FROM dispense WHERE dispense_id = 'D0001';
DELETE FROM prescription WHERE pres_id = 'S0001';
DELETE FROM consultation WHERE consult_id = 'C0001';
DELETE FROM registration WHERE reg_id = 'R0001';
DELETE FROM patient WHERE pat_id = 'P0001';
DELETE FROM herb WHERE herb_id IN ('H001', 'H002');
REPLACE INTO location VALUES (1, '總店');
INSERT INTO patient VALUES ('P0001', TO_BASE64(AES_ENCRYPT('陳大文', 'clinic-key')), TO_BASE64(AES_ENCRYPT('Chan Tai Man', 'clinic-key')));
INSERT INTO registration (reg_id, pat_id, reg_date, regStatus_id) VALUES ('R0001', 'P0001', CURDATE(), 7);
INSERT INTO consultation VALUES ('C0001', 'R0001', '李醫師');
INSERT INTO prescription VALUES ('S0001', 'C0001', 1, 0);
INSERT INTO dispense (dispense_id, dispense_no, reg_id, pres_id, regStatus_id, location_id) VALUES ('D0001', 1, 'R0001', 'S0001', 7, 1);
INSERT INTO herb VALUES ('H001', '6900000000011', '黃芪', 'Astragalus', 1000), ('H002', '6900000000028', '當歸', 'Angelica', 1000);
INSERT INTO dispense_detail (dispense_id, dispense_no, herb_id, dispenseDtl_each_pres_qty, dispenseDtl_pres_qty) VALUES
  ('D0001', 1, 'H001', 2, 6), ('D0001', 1, 'H002', 5, 20);
