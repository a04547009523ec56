-- The live queue that Form1.Proses replaces every pass.
CREATE TABLE IF NOT EXISTS status (
  namapoli VARCHAR(100),
  namadokter VARCHAR(100),
  totalantrean INT,
  sisaantrean INT,
  antreanpanggil VARCHAR(20),
  sisakuotajkn INT,
  kuotajkn INT,
  sisakuotanonjkn INT,
  kuotanonjkn INT,
  keterangan VARCHAR(255)
);
