-- Catalogo: lingue, lavorazioni, calendario dei centri, catalogo esterno, articoli e fasi.
-- listini, sconti e perprov sono in schema.sql.

-- lingue (ValCodiceDb TABLING: codice 1..3, descrizione)
CREATE TABLE tabling (
  tb_codling smallint NOT NULL,
  tb_desling varchar(30) NOT NULL DEFAULT '',
  PRIMARY KEY (tb_codling)
);

-- lavorazioni (ValCodiceDb TABLAVO)
CREATE TABLE tablavo (
  tb_codlavo smallint NOT NULL,
  tb_deslavo varchar(30) NOT NULL DEFAULT '',
  PRIMARY KEY (tb_codlavo)
);

-- calendario dei centri di lavoro (CaricaCalCentro; centro 0 = ditta): i giorni elencati,
-- lavorativi con cc_lavora 'S', festivi con 'N'; gli altri giorni seguono sabato/domenica
CREATE TABLE calcent (
  codditt varchar(12) NOT NULL,
  cc_codcent integer NOT NULL DEFAULT 0,
  cc_data timestamp NOT NULL,
  cc_lavora varchar(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (codditt, cc_codcent, cc_data)
);

-- catalogo esterno: articolo del fornitore (codice, fornitore, marca) con i prezzi pubblico e ingrosso
CREATE TABLE artest (
  codditt varchar(12) NOT NULL,
  ae_codartf varchar(50) NOT NULL,
  ae_forn integer NOT NULL DEFAULT 0,
  ae_codmarc varchar(10) NOT NULL DEFAULT '',
  ae_descr varchar(80) NOT NULL DEFAULT '',
  ae_desint varchar(255) NOT NULL DEFAULT '',
  ae_unmis varchar(3) NOT NULL DEFAULT '',
  ae_przpubb numeric(18,6) NOT NULL DEFAULT 0,
  ae_przingr numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, ae_codartf, ae_forn, ae_codmarc)
);

-- articoli (ValCodiceDb ARTICO: codice ar_codart, descrizione ar_descr)
CREATE TABLE artico (
  codditt varchar(12) NOT NULL,
  ar_codart varchar(50) NOT NULL,
  ar_descr varchar(80) NOT NULL DEFAULT '',
  ar_desint varchar(255) NOT NULL DEFAULT '',
  ar_unmis varchar(3) NOT NULL DEFAULT '',
  ar_forn integer NOT NULL DEFAULT 0,
  ar_codmarc varchar(10) NOT NULL DEFAULT '',
  ar_controa integer NOT NULL DEFAULT 0,
  ar_controp integer NOT NULL DEFAULT 0,
  ar_contros integer NOT NULL DEFAULT 0,
  ar_gesfasi varchar(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (codditt, ar_codart)
);

-- fasi dell'articolo (ValCodiceDb ARTFASI: codice = fase, strPar1 = articolo)
CREATE TABLE artfasi (
  codditt varchar(12) NOT NULL,
  af_fase smallint NOT NULL,
  af_codart varchar(50) NOT NULL,
  af_descr varchar(40) NOT NULL DEFAULT '',
  af_codlavo smallint NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, af_fase, af_codart)
);
