-- Prezzi, sconti, provvigioni, unita' di misura, disponibilita', codici articolo e allegati.
-- listini, sconti e perprov sono in schema.sql.

-- articoli: ar_descr e' la descrizione di ValCodiceDb; ar_codroot/ar_codvar1/ar_prevar scelgono il codice dei listini
-- unita' di misura: ar_unmis principale; ar_unmis2 vale ar_conver unita' principali; ar_confez2 vale ar_qtacon2;
-- ar_unmis4 vale il risultato di ar_formula sulle misure (mis1, mis2, mis3); ar_umintra2 = unita' supplementare Intra
CREATE TABLE artico (
  codditt varchar(12) NOT NULL,
  ar_codart varchar(50) NOT NULL,
  ar_descr varchar(80) NOT NULL DEFAULT '',
  ar_codroot varchar(50) NOT NULL DEFAULT '',
  ar_codvar1 varchar(20) NOT NULL DEFAULT '',
  ar_prevar varchar(1) NOT NULL DEFAULT ' ',
  ar_perqta numeric(18,6) NOT NULL DEFAULT 1,
  ar_unmis varchar(3) NOT NULL DEFAULT '',
  ar_unmis2 varchar(3) NOT NULL DEFAULT '',
  ar_conver numeric(18,6) NOT NULL DEFAULT 0,
  ar_confez2 varchar(3) NOT NULL DEFAULT '',
  ar_qtacon2 numeric(18,6) NOT NULL DEFAULT 0,
  ar_unmis4 varchar(3) NOT NULL DEFAULT '',
  ar_formula varchar(255) NOT NULL DEFAULT '',
  ar_umintra2 varchar(3) NOT NULL DEFAULT '',
  ar_ultcos numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, ar_codart)
);

-- descrizioni dell'articolo per lingua
CREATE TABLE artling (
  codditt varchar(12) NOT NULL,
  al_codart varchar(50) NOT NULL,
  al_lingua smallint NOT NULL,
  al_descr varchar(80) NOT NULL DEFAULT '',
  al_desint varchar(80) NOT NULL DEFAULT '',
  al_note varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, al_codart, al_lingua)
);

-- barcode: bc_tipo "U" = unico
CREATE TABLE barcode (
  codditt varchar(12) NOT NULL,
  bc_code varchar(50) NOT NULL,
  bc_codart varchar(50) NOT NULL DEFAULT '',
  bc_fase smallint NOT NULL DEFAULT 0,
  bc_unmis varchar(3) NOT NULL DEFAULT '',
  bc_quant numeric(18,6) NOT NULL DEFAULT 1,
  bc_tipo varchar(1) NOT NULL DEFAULT ' ',
  bc_tagl varchar(4) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, bc_code)
);

-- codice dell'articolo presso il cliente/fornitore
CREATE TABLE codarfo (
  codditt varchar(12) NOT NULL,
  caf_codart varchar(50) NOT NULL,
  caf_conto integer NOT NULL,
  caf_codarfo varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, caf_codart, caf_conto)
);

-- progressivi di magazzino per articolo, magazzino e fase
CREATE TABLE artpro (
  codditt varchar(12) NOT NULL,
  ap_codart varchar(50) NOT NULL,
  ap_magaz smallint NOT NULL,
  ap_fase smallint NOT NULL DEFAULT 0,
  ap_esist numeric(18,6) NOT NULL DEFAULT 0,
  ap_ordin numeric(18,6) NOT NULL DEFAULT 0,
  ap_impeg numeric(18,6) NOT NULL DEFAULT 0,
  ap_prenot numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, ap_codart, ap_magaz, ap_fase)
);

-- progressivi estesi: per commessa, lotto, ubicazione e taglia
CREATE TABLE artprox (
  codditt varchar(12) NOT NULL,
  apx_codart varchar(50) NOT NULL,
  apx_magaz smallint NOT NULL,
  apx_fase smallint NOT NULL DEFAULT 0,
  apx_commeca integer NOT NULL DEFAULT 0,
  apx_lotto integer NOT NULL DEFAULT 0,
  apx_ubicaz varchar(18) NOT NULL DEFAULT ' ',
  apx_taglia varchar(4) NOT NULL DEFAULT ' ',
  apx_esist numeric(18,6) NOT NULL DEFAULT 0,
  apx_ordin numeric(18,6) NOT NULL DEFAULT 0,
  apx_impeg numeric(18,6) NOT NULL DEFAULT 0,
  apx_prenot numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, apx_codart, apx_magaz, apx_fase, apx_commeca, apx_lotto, apx_ubicaz, apx_taglia)
);

-- dati dell'articolo per magazzino: ubicazione predefinita
CREATE TABLE artdef (
  codditt varchar(12) NOT NULL,
  ad_codart varchar(50) NOT NULL,
  ad_magaz smallint NOT NULL,
  ad_ubicaz varchar(18) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, ad_codart, ad_magaz)
);

-- magazzini: tb_magconto <> 0 = magazzino del terzista con quel conto
CREATE TABLE tabmaga (
  codditt varchar(12) NOT NULL,
  tb_codmaga smallint NOT NULL,
  tb_desmaga varchar(40) NOT NULL DEFAULT '',
  tb_magconto integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tb_codmaga)
);

-- agenti: tb_gestscpr "S" = provvigioni legate agli sconti
CREATE TABLE tabcage (
  codditt varchar(12) NOT NULL,
  tb_codcage integer NOT NULL,
  tb_descage varchar(40) NOT NULL DEFAULT '',
  tb_gestscpr varchar(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (codditt, tb_codcage)
);

-- pagamento del cliente per tipo documento
CREATE TABLE cltipb (
  codditt varchar(12) NOT NULL,
  cb_conto integer NOT NULL,
  cb_tipobf smallint NOT NULL,
  cb_codpaga smallint NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, cb_conto, cb_tipobf)
);

-- liste di articoli selezionati (lListaSel di CercaPrezzo)
CREATE TABLE listsel (
  codditt varchar(12) NOT NULL,
  lse_lista integer NOT NULL,
  lse_codart varchar(50) NOT NULL,
  PRIMARY KEY (codditt, lse_lista, lse_codart)
);

-- righe dei movimenti di magazzino: mm_segnoesist 1 = carico, -1 = scarico, 0 = non muove l'esistenza
CREATE TABLE movmag (
  codditt varchar(12) NOT NULL,
  mm_tipork varchar(1) NOT NULL,
  mm_anno smallint NOT NULL,
  mm_serie varchar(3) NOT NULL DEFAULT ' ',
  mm_numdoc integer NOT NULL,
  mm_riga integer NOT NULL,
  mm_codart varchar(50) NOT NULL DEFAULT '',
  mm_fase smallint NOT NULL DEFAULT 0,
  mm_magaz smallint NOT NULL DEFAULT 0,
  mm_datdoc timestamp NOT NULL DEFAULT '1900-01-01',
  mm_segnoesist smallint NOT NULL DEFAULT 0,
  mm_quant numeric(18,6) NOT NULL DEFAULT 0,
  mm_valore numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);

-- organigramma: risorse (og_progr), con l'eventuale contatto og_codcont
CREATE TABLE organig (
  codditt varchar(12) NOT NULL,
  og_progr integer NOT NULL,
  og_descont varchar(50) NOT NULL DEFAULT '',
  og_descont2 varchar(50) NOT NULL DEFAULT '',
  og_codcont integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, og_progr)
);

-- contatti delle risorse
CREATE TABLE tabcont (
  codditt varchar(12) NOT NULL,
  tb_codcont integer NOT NULL,
  tb_descont varchar(50) NOT NULL DEFAULT '',
  tb_descont2 varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, tb_codcont)
);

-- allegati (collegamenti a file): ao_percorso = sottocartella della cartella documenti
CREATE TABLE allole (
  codditt varchar(12) NOT NULL,
  ao_progress integer NOT NULL,
  ao_descr varchar(255) NOT NULL DEFAULT '',
  ao_tipo varchar(3) NOT NULL DEFAULT ' ',
  ao_codice integer NOT NULL DEFAULT 0,
  ao_strcod varchar(50) NOT NULL DEFAULT '',
  ao_tipork varchar(1) NOT NULL DEFAULT ' ',
  ao_tipodoc varchar(3) NOT NULL DEFAULT ' ',
  ao_annodoc smallint NOT NULL DEFAULT 0,
  ao_seriedoc varchar(3) NOT NULL DEFAULT ' ',
  ao_numdoc integer NOT NULL DEFAULT 0,
  ao_rigadoc integer NOT NULL DEFAULT 0,
  ao_commeca integer NOT NULL DEFAULT 0,
  ao_lotto integer NOT NULL DEFAULT 0,
  ao_matric varchar(50) NOT NULL DEFAULT '',
  ao_percorso varchar(255) NOT NULL DEFAULT '',
  ao_nomefile varchar(255) NOT NULL DEFAULT '',
  ao_controp integer NOT NULL DEFAULT 0,
  ao_codlead integer NOT NULL DEFAULT 0,
  ao_codoppo integer NOT NULL DEFAULT 0,
  ao_codchia integer NOT NULL DEFAULT 0,
  ao_numcontr integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, ao_progress)
);
