-- File bancari: ditta, banche, ABI/CAB, anagrafiche, destinazioni, causali, stati, scadenze, righe di magazzino.
-- tabvalu (tb_sigla = codice ISO della valuta) e' in schema.sql.

-- dati della ditta (ValCodiceDb TABANAZ: il codice e' la ditta stessa)
CREATE TABLE tabanaz (
  codditt varchar(12) NOT NULL,
  tb_azrags1 varchar(50) NOT NULL DEFAULT '',
  tb_azrags2 varchar(50) NOT NULL DEFAULT '',
  tb_azindir varchar(50) NOT NULL DEFAULT '',
  tb_azcap varchar(9) NOT NULL DEFAULT '',
  tb_azcitta varchar(50) NOT NULL DEFAULT '',
  tb_azprov varchar(2) NOT NULL DEFAULT '',
  tb_azstato varchar(3) NOT NULL DEFAULT '',
  tb_azpiva varchar(20) NOT NULL DEFAULT '',
  tb_azcodf varchar(16) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt)
);

-- nostre banche: tb_rifriba = codice SIA, tb_csbf = conto, tb_codcuc = CUC, tb_rididcred = identificativo creditore SDD
CREATE TABLE tabbanc (
  codditt varchar(12) NOT NULL,
  tb_codbanc integer NOT NULL,
  tb_rifriba varchar(5) NOT NULL DEFAULT '',
  tb_abi integer NOT NULL DEFAULT 0,
  tb_cab integer NOT NULL DEFAULT 0,
  tb_csbf varchar(12) NOT NULL DEFAULT '',
  tb_prefiban varchar(4) NOT NULL DEFAULT '',
  tb_cin varchar(1) NOT NULL DEFAULT '',
  tb_codcuc varchar(8) NOT NULL DEFAULT '',
  tb_swift varchar(11) NOT NULL DEFAULT '',
  tb_rididcred varchar(35) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, tb_codbanc)
);

-- istituti (ValCodiceDb ABI): abicodalf = BIC
CREATE TABLE abi (
  abicodabi integer NOT NULL,
  abicodalf varchar(11) NOT NULL DEFAULT '',
  PRIMARY KEY (abicodabi)
);

-- filiali (ValCodiceDb CAB: codice = CAB, strPar1 = ABI): abcstato 'I' o ' ' = in Italia
CREATE TABLE cab (
  abccodcab integer NOT NULL,
  abccodabi integer NOT NULL,
  abcswift varchar(11) NOT NULL DEFAULT '',
  abcstato varchar(1) NOT NULL DEFAULT ' ',
  PRIMARY KEY (abccodcab, abccodabi)
);

-- clienti e fornitori (ValCodiceDb ANAGRA)
CREATE TABLE anagra (
  codditt varchar(12) NOT NULL,
  an_conto integer NOT NULL,
  an_descr1 varchar(50) NOT NULL DEFAULT '',
  an_descr2 varchar(50) NOT NULL DEFAULT '',
  an_indir varchar(50) NOT NULL DEFAULT '',
  an_cap varchar(9) NOT NULL DEFAULT '',
  an_citta varchar(50) NOT NULL DEFAULT '',
  an_prov varchar(2) NOT NULL DEFAULT '',
  an_stato varchar(3) NOT NULL DEFAULT '',
  an_pariva varchar(20) NOT NULL DEFAULT '',
  an_codfis varchar(16) NOT NULL DEFAULT '',
  an_contatt varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, an_conto)
);

-- destinazioni diverse (ValCodiceDb DESTDIV: codice = destinazione, strPar1 = conto)
CREATE TABLE destdiv (
  codditt varchar(12) NOT NULL,
  dd_coddest integer NOT NULL,
  dd_conto integer NOT NULL,
  dd_nomdest varchar(50) NOT NULL DEFAULT '',
  dd_inddest varchar(50) NOT NULL DEFAULT '',
  dd_capdest varchar(9) NOT NULL DEFAULT '',
  dd_locdest varchar(50) NOT NULL DEFAULT '',
  dd_prodest varchar(2) NOT NULL DEFAULT '',
  dd_stato varchar(3) NOT NULL DEFAULT '',
  dd_pariva varchar(20) NOT NULL DEFAULT '',
  dd_codfis varchar(16) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, dd_coddest, dd_conto)
);

-- causali contabili (ValCodiceDb TABCAUC): tb_numregi2 <> 0 = riferimento alla partita
CREATE TABLE tabcauc (
  tb_codcauc smallint NOT NULL,
  tb_numregi2 smallint NOT NULL DEFAULT 0,
  PRIMARY KEY (tb_codcauc)
);

-- stati (ValCodiceDb TABSTAT): tb_siglacee = sigla ISO a 2 lettere, tb_cod770 = codice paese
CREATE TABLE tabstat (
  tb_codstat varchar(3) NOT NULL,
  tb_siglacee varchar(2) NOT NULL DEFAULT '',
  tb_cod770 smallint NOT NULL DEFAULT 0,
  PRIMARY KEY (tb_codstat)
);

-- scadenze: la partita (conto, anno, serie, numero, rata), la distinta (sc_annodist, sc_numdist, sc_pnint),
-- importi (sc_importoda in valuta di conto, sc_impvalda in valuta sc_codvalu), coordinate bancarie, dati RID/SDD
CREATE TABLE scaden (
  codditt varchar(12) NOT NULL,
  sc_conto integer NOT NULL DEFAULT 0,
  sc_annpar smallint NOT NULL DEFAULT 0,
  sc_alfpar varchar(1) NOT NULL DEFAULT ' ',
  sc_numpar integer NOT NULL DEFAULT 0,
  sc_numrata smallint NOT NULL DEFAULT 0,
  sc_annodist smallint NOT NULL DEFAULT 0,
  sc_numdist integer NOT NULL DEFAULT 0,
  sc_pnint varchar(1) NOT NULL DEFAULT ' ',
  sc_tippaga varchar(1) NOT NULL DEFAULT ' ',
  sc_darave varchar(1) NOT NULL DEFAULT ' ',
  sc_controp integer NOT NULL DEFAULT 0,
  sc_coddest integer NOT NULL DEFAULT 0,
  sc_codbanc integer NOT NULL DEFAULT 0,
  sc_abi integer NOT NULL DEFAULT 0,
  sc_cab integer NOT NULL DEFAULT 0,
  sc_numcc varchar(20) NOT NULL DEFAULT '',
  sc_cin varchar(1) NOT NULL DEFAULT '',
  sc_prefiban varchar(4) NOT NULL DEFAULT '',
  sc_iban varchar(34) NOT NULL DEFAULT '',
  sc_swift varchar(11) NOT NULL DEFAULT '',
  sc_importo numeric(18,2) NOT NULL DEFAULT 0,
  sc_importoda numeric(18,2) NOT NULL DEFAULT 0,
  sc_impvalda numeric(18,2) NOT NULL DEFAULT 0,
  sc_codvalu smallint NOT NULL DEFAULT 0,
  sc_datsca timestamp NOT NULL DEFAULT '1900-01-01',
  sc_datdoc timestamp NOT NULL DEFAULT '1900-01-01',
  sc_numdoc integer NOT NULL DEFAULT 0,
  sc_alfdoc varchar(1) NOT NULL DEFAULT ' ',
  sc_numeff integer NOT NULL DEFAULT 0,
  sc_descr varchar(80) NOT NULL DEFAULT '',
  sc_cup varchar(15) NOT NULL DEFAULT '',
  sc_cig varchar(10) NOT NULL DEFAULT '',
  sc_banc1 varchar(50) NOT NULL DEFAULT '',
  sc_banc2 varchar(50) NOT NULL DEFAULT '',
  sc_causale smallint NOT NULL DEFAULT 0,
  sc_tiporid varchar(1) NOT NULL DEFAULT ' ',
  sc_tiposeqrid varchar(1) NOT NULL DEFAULT ' ',
  sc_idmandrid varchar(35) NOT NULL DEFAULT '',
  sc_dtmandrid timestamp NOT NULL DEFAULT '1900-01-01',
  sc_tipcvs varchar(3) NOT NULL DEFAULT ' ',
  sc_cauval varchar(5) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata)
);

-- righe dei documenti di magazzino (descrizione, unita' di misura, quantita', valore)
CREATE TABLE movmag (
  codditt varchar(12) NOT NULL,
  mm_tipork varchar(1) NOT NULL,
  mm_anno smallint NOT NULL,
  mm_serie varchar(3) NOT NULL DEFAULT ' ',
  mm_numdoc integer NOT NULL,
  mm_riga integer NOT NULL,
  mm_descr varchar(80) NOT NULL DEFAULT '',
  mm_ump varchar(3) NOT NULL DEFAULT '',
  mm_quant numeric(18,3) NOT NULL DEFAULT 0,
  mm_valore numeric(18,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);
