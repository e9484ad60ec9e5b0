-- Schema PostgreSQL: le tabelle e le colonne che lo strato dati legge e scrive.
-- ValCodiceDb: la prima colonna della chiave primaria (oltre a codditt) e' il codice cercato,
-- le altre strPar1..3; la prima colonna fuori chiave e' la descrizione.

-- opzioni (GetSettingBus: codditt vuota)
CREATE TABLE impostazioni (
  codditt varchar(12) NOT NULL DEFAULT '',
  im_programma varchar(50) NOT NULL,
  im_sezione varchar(50) NOT NULL,
  im_sottosez varchar(50) NOT NULL,
  im_chiave varchar(80) NOT NULL,
  im_valore varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, im_programma, im_sezione, im_sottosez, im_chiave)
);

-- numeratori (LegNuma/AggNuma)
CREATE TABLE tabnuma (
  codditt varchar(12) NOT NULL,
  tb_numtipo varchar(3) NOT NULL,
  tb_numserie varchar(3) NOT NULL DEFAULT ' ',
  tb_numanno smallint NOT NULL DEFAULT 0,
  tb_numero integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tb_numtipo, tb_numserie, tb_numanno)
);

-- valute: tb_sigla e' la descrizione (codice ISO)
CREATE TABLE tabvalu (
  tb_codvalu smallint NOT NULL PRIMARY KEY,
  tb_sigla varchar(3) NOT NULL DEFAULT '',
  tb_desvalu varchar(30) NOT NULL DEFAULT '',
  tb_ndec smallint NOT NULL DEFAULT 2,
  tb_ndecpu smallint NOT NULL DEFAULT 2
);

-- cambi: unita' di valuta per una unita' di valuta di conto
CREATE TABLE cambi (
  wx_codvalu smallint NOT NULL,
  wx_datcamb timestamp NOT NULL,
  wx_cambio numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (wx_codvalu, wx_datcamb)
);

-- codici IVA
CREATE TABLE tabciva (
  tb_codciva smallint NOT NULL PRIMARY KEY,
  tb_desciva varchar(40) NOT NULL DEFAULT '',
  tb_aliq numeric(6,2) NOT NULL DEFAULT 0,
  tb_tipiva varchar(1) NOT NULL DEFAULT ' '
);
