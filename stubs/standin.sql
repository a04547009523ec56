-- Stand-in data for the SQL Server stand-in (tds-server.js): the procedures the programs call,
-- with the tables they read, in MariaDB's database simrs. start.sh sets @ref_port first.
-- Rows already there are kept, so edits survive a restart.
CREATE TABLE IF NOT EXISTS sep_param (
  nama VARCHAR(50) PRIMARY KEY,
  consid VARCHAR(50),
  secretkey VARCHAR(100),
  url VARCHAR(255),
  userkey VARCHAR(100)
);
INSERT IGNORE INTO sep_param VALUES
  ('SEP_URLCARIRUJ', '21095', 'rsT3stK3y', CONCAT('http://127.0.0.1:', @ref_port, '/rujukan'), 'uk-8f2a61');

CREATE TABLE IF NOT EXISTS antrian_live (
  namapoli VARCHAR(100),
  namadokter VARCHAR(100),
  totalantrean INT,
  sisaantrean INT,
  antreanpanggil VARCHAR(20),
  sisakuotajkn INT,
  kuotajkn INT,
  sisakuotanonjkn INT,
  kuotanonjkn INT,
  keterangan VARCHAR(255),
  PRIMARY KEY (namapoli, namadokter)
);
INSERT IGNORE INTO antrian_live VALUES
  ('POLI ANAK', 'dr. Sari Wulandari, Sp.A', 24, 9, 'A-15', 10, 30, 4, 10, 'Praktik 08.00-12.00'),
  ('POLI DALAM', 'dr. Bambang Hartono, Sp.PD', 31, 12, 'B-19', 7, 35, 2, 10, NULL);

DELIMITER //
-- Four result sets of one value each, in the order FrmBr reads them.
CREATE OR REPLACE PROCEDURE spd_CekDataSEP_TEMPPARAM(IN p_nama VARCHAR(50))
BEGIN
  SELECT consid FROM sep_param WHERE nama = p_nama;
  SELECT secretkey FROM sep_param WHERE nama = p_nama;
  SELECT url FROM sep_param WHERE nama = p_nama;
  SELECT userkey FROM sep_param WHERE nama = p_nama;
END//

-- The ten columns in the order of Form1's insert into status.
CREATE OR REPLACE PROCEDURE spd_AntLIVE()
BEGIN
  SELECT namapoli, namadokter, totalantrean, sisaantrean, antreanpanggil,
         sisakuotajkn, kuotajkn, sisakuotanonjkn, kuotanonjkn, keterangan
  FROM antrian_live ORDER BY namapoli, namadokter;
END//
DELIMITER ;
