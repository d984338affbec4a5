-- Stand-in for the main accounting program's main database (MariaDB): the registers and their years.
CREATE TABLE tbEwidencje (
  Id INT AUTO_INCREMENT PRIMARY KEY,
  Symbol VARCHAR(50) NOT NULL,
  Nazwa VARCHAR(255) NOT NULL DEFAULT '',
  Miejscowosc VARCHAR(255) NOT NULL DEFAULT '',
  Ulica VARCHAR(255) NULL,
  Poczta VARCHAR(255) NULL,
  Telefon VARCHAR(50) NULL,
  Email VARCHAR(255) NULL,
  Nip VARCHAR(20) NOT NULL DEFAULT ''
);
CREATE TABLE tbOkresyEwidencji (
  Id INT AUTO_INCREMENT PRIMARY KEY,
  IdEwidencji INT NOT NULL,
  Rok INT NOT NULL
);
