-- Lansaro call database (MySQL dialect). ligacao is the total table; each month has
-- ligacao_AAAAMM, created LIKE ligacao on first use.
CREATE TABLE IF NOT EXISTS ligacao (
  codigo INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  arquivo VARCHAR(512) NOT NULL,
  canal INT NOT NULL DEFAULT 0,
  tipo INT NOT NULL DEFAULT 0,
  bina VARCHAR(32) NOT NULL DEFAULT '',
  observacao VARCHAR(1000) NOT NULL DEFAULT '',
  serial VARCHAR(64) NOT NULL DEFAULT '',
  software INT NOT NULL DEFAULT 0,
  data_inicio DATETIME NOT NULL,
  data_fim DATETIME NULL,
  duracao INT NOT NULL DEFAULT 0,
  importante TINYINT(1) NOT NULL DEFAULT 0,
  fsk_verificado TINYINT(1) NOT NULL DEFAULT 0,
  ocorrencia INT NOT NULL DEFAULT 0,
  deletada TINYINT(1) NOT NULL DEFAULT 0,
  INDEX ix_ligacao_data (data_inicio),
  INDEX ix_ligacao_arquivo (arquivo)
);

CREATE TABLE IF NOT EXISTS contato (
  codigo INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nome VARCHAR(100) NOT NULL,
  telefone VARCHAR(32) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS usuario_canal (
  canal INT NOT NULL PRIMARY KEY,
  nome VARCHAR(100) NOT NULL
);
