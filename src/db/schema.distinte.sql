-- Distinte base, cicli, taglie e colori, stampe matricole e lotti, ricarichi listini, alert.

-- articoli: le colonne lette da distinte, cicli e stampe
-- ar_codtagl = tabella taglie (0 = articolo base); ar_tipoopz 'G' = articolo modello (codice + colore + variante)
CREATE TABLE artico (
  codditt varchar(12) NOT NULL,
  ar_codart varchar(50) NOT NULL,
  ar_descr varchar(40) NOT NULL DEFAULT '',
  ar_gesvar varchar(1) NOT NULL DEFAULT 'N',
  ar_rrfence integer NOT NULL DEFAULT 0,
  ar_fcorrlt numeric(18,6) NOT NULL DEFAULT 0,
  ar_perqta numeric(18,6) NOT NULL DEFAULT 1,
  ar_consmrp varchar(1) NOT NULL DEFAULT 'S',
  ar_gesfasi varchar(1) NOT NULL DEFAULT 'N',
  ar_codtagl smallint NOT NULL DEFAULT 0,
  ar_tipoopz varchar(1) NOT NULL DEFAULT ' ',
  ar_gruppo smallint NOT NULL DEFAULT 0,
  ar_sotgru smallint NOT NULL DEFAULT 0,
  ar_codmarc integer NOT NULL DEFAULT 0,
  ar_codcfam varchar(6) NOT NULL DEFAULT '',
  ar_clasliv1 varchar(12) NOT NULL DEFAULT '',
  ar_clasliv2 varchar(12) NOT NULL DEFAULT '',
  ar_clasliv3 varchar(12) NOT NULL DEFAULT '',
  ar_clasliv4 varchar(12) NOT NULL DEFAULT '',
  ar_clasliv5 varchar(12) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, ar_codart)
);

-- fasi dell'articolo (ValCodiceDb: codice = fase, strPar1 = articolo)
CREATE TABLE artfasi (
  codditt varchar(12) NOT NULL,
  af_fase smallint NOT NULL,
  af_codart varchar(50) NOT NULL,
  af_descr varchar(40) NOT NULL DEFAULT '',
  af_rrfence integer NOT NULL DEFAULT 0,
  af_fcorrlt numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, af_fase, af_codart)
);

-- testata distinta base: il codice distinta e' il codice dell'articolo padre; db_fantasma 'S' = distinta fantasma
CREATE TABLE distbas (
  codditt varchar(12) NOT NULL,
  db_coddb varchar(50) NOT NULL,
  db_descr varchar(40) NOT NULL DEFAULT '',
  db_fantasma varchar(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (codditt, db_coddb)
);

-- righe distinta base (materiali)
-- md_fase = fase del padre in cui si consuma (0 = nessuna); md_interr 'F' = legame fantasma;
-- md_tctipo C/G = taglia mappata, D/E/G = colore mappato; md_proven 'T' = fornito dal terzista;
-- validita': date, cliente e commessa (0 = tutti), articolo radice ('' = tutti), indice taglia padre (0 = tutte)
CREATE TABLE movdis (
  codditt varchar(12) NOT NULL,
  md_coddb varchar(50) NOT NULL,
  md_riga integer NOT NULL,
  md_codfigli varchar(50) NOT NULL DEFAULT '',
  md_fasefigli smallint NOT NULL DEFAULT 0,
  md_unmis varchar(3) NOT NULL DEFAULT '',
  md_ump varchar(3) NOT NULL DEFAULT '',
  md_misura1 numeric(18,6) NOT NULL DEFAULT 0,
  md_misura2 numeric(18,6) NOT NULL DEFAULT 0,
  md_misura3 numeric(18,6) NOT NULL DEFAULT 0,
  md_codmaga smallint NOT NULL DEFAULT 0,
  md_proven varchar(1) NOT NULL DEFAULT ' ',
  md_note varchar(255) NOT NULL DEFAULT '',
  md_perpz numeric(18,6) NOT NULL DEFAULT 1,
  md_quantump numeric(18,6) NOT NULL DEFAULT 0,
  md_sfrido numeric(18,6) NOT NULL DEFAULT 0,
  md_ritardo integer NOT NULL DEFAULT 0,
  md_interr varchar(1) NOT NULL DEFAULT ' ',
  md_tctipo varchar(1) NOT NULL DEFAULT ' ',
  md_fase smallint NOT NULL DEFAULT 0,
  md_dtinval timestamp NOT NULL DEFAULT '1900-01-01',
  md_dtfival timestamp NOT NULL DEFAULT '2099-12-31',
  md_codclie integer NOT NULL DEFAULT 0,
  md_commeca integer NOT NULL DEFAULT 0,
  md_codroot varchar(50) NOT NULL DEFAULT '',
  md_indtagl smallint NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, md_coddb, md_riga)
);

-- cicli di lavorazione del padre (fasi/lavorazioni); ml_fase = fase del padre, ml_tipoop = tipo operazione
CREATE TABLE movlav (
  codditt varchar(12) NOT NULL,
  ml_coddb varchar(50) NOT NULL,
  ml_riga integer NOT NULL,
  ml_fase smallint NOT NULL DEFAULT 0,
  ml_codlavo integer NOT NULL DEFAULT 0,
  ml_descr varchar(40) NOT NULL DEFAULT '',
  ml_tipoop smallint NOT NULL DEFAULT 0,
  ml_tempo numeric(18,6) NOT NULL DEFAULT 0,
  ml_dtinval timestamp NOT NULL DEFAULT '1900-01-01',
  ml_dtfival timestamp NOT NULL DEFAULT '2099-12-31',
  ml_codclie integer NOT NULL DEFAULT 0,
  ml_commeca integer NOT NULL DEFAULT 0,
  ml_codroot varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, ml_coddb, ml_riga)
);

-- taglie: tb_dest01..24 = descrizione della taglia di indice 1..24
CREATE TABLE tabtagl (
  tb_codtagl smallint NOT NULL,
  tb_destagl varchar(30) NOT NULL DEFAULT '',
  tb_dest01 varchar(10) NOT NULL DEFAULT '',
  tb_dest02 varchar(10) NOT NULL DEFAULT '',
  tb_dest03 varchar(10) NOT NULL DEFAULT '',
  tb_dest04 varchar(10) NOT NULL DEFAULT '',
  tb_dest05 varchar(10) NOT NULL DEFAULT '',
  tb_dest06 varchar(10) NOT NULL DEFAULT '',
  tb_dest07 varchar(10) NOT NULL DEFAULT '',
  tb_dest08 varchar(10) NOT NULL DEFAULT '',
  tb_dest09 varchar(10) NOT NULL DEFAULT '',
  tb_dest10 varchar(10) NOT NULL DEFAULT '',
  tb_dest11 varchar(10) NOT NULL DEFAULT '',
  tb_dest12 varchar(10) NOT NULL DEFAULT '',
  tb_dest13 varchar(10) NOT NULL DEFAULT '',
  tb_dest14 varchar(10) NOT NULL DEFAULT '',
  tb_dest15 varchar(10) NOT NULL DEFAULT '',
  tb_dest16 varchar(10) NOT NULL DEFAULT '',
  tb_dest17 varchar(10) NOT NULL DEFAULT '',
  tb_dest18 varchar(10) NOT NULL DEFAULT '',
  tb_dest19 varchar(10) NOT NULL DEFAULT '',
  tb_dest20 varchar(10) NOT NULL DEFAULT '',
  tb_dest21 varchar(10) NOT NULL DEFAULT '',
  tb_dest22 varchar(10) NOT NULL DEFAULT '',
  tb_dest23 varchar(10) NOT NULL DEFAULT '',
  tb_dest24 varchar(10) NOT NULL DEFAULT '',
  PRIMARY KEY (tb_codtagl)
);

-- taglie del figlio per riga distinta: per indice taglia del padre, indice taglia del figlio composto
-- e variante taglia (suffisso del codice) del figlio base
CREATE TABLE movdistg (
  codditt varchar(12) NOT NULL,
  mt_coddb varchar(50) NOT NULL,
  mt_riga integer NOT NULL,
  mt_indtaglpadr smallint NOT NULL,
  mt_indtaglfigl smallint NOT NULL DEFAULT 0,
  mt_vartagl varchar(10) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, mt_coddb, mt_riga, mt_indtaglpadr)
);

-- colori del figlio per riga distinta: colore del padre -> colore del figlio (senza riga resta quello del padre)
CREATE TABLE movdisco (
  codditt varchar(12) NOT NULL,
  mc_coddb varchar(50) NOT NULL,
  mc_riga integer NOT NULL,
  mc_colpadr varchar(10) NOT NULL,
  mc_colfigl varchar(10) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, mc_coddb, mc_riga, mc_colpadr)
);

-- causali di magazzino: tb_esist 1 = carico, -1 = scarico, 0 = nessun effetto
CREATE TABLE tabcaum (
  tb_codcaum smallint NOT NULL,
  tb_descaum varchar(40) NOT NULL DEFAULT '',
  tb_esist smallint NOT NULL DEFAULT 0,
  PRIMARY KEY (tb_codcaum)
);

-- testate dei movimenti di magazzino
CREATE TABLE testmag (
  codditt varchar(12) NOT NULL,
  tm_tipork varchar(1) NOT NULL,
  tm_anno smallint NOT NULL,
  tm_serie varchar(3) NOT NULL,
  tm_numdoc integer NOT NULL,
  tm_datdoc timestamp NOT NULL DEFAULT '1900-01-01',
  tm_magaz smallint NOT NULL DEFAULT 0,
  tm_conto integer NOT NULL DEFAULT 0,
  tm_causale smallint NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc)
);

-- righe dei movimenti di magazzino; mm_lotto = progressivo lotto (analotti)
CREATE TABLE movmag (
  codditt varchar(12) NOT NULL,
  mm_tipork varchar(1) NOT NULL,
  mm_anno smallint NOT NULL,
  mm_serie varchar(3) NOT NULL,
  mm_numdoc integer NOT NULL,
  mm_riga integer NOT NULL,
  mm_codart varchar(50) NOT NULL DEFAULT '',
  mm_fase smallint NOT NULL DEFAULT 0,
  mm_quant numeric(18,6) NOT NULL DEFAULT 0,
  mm_lotto integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);

-- matricole movimentate per riga di movimento
CREATE TABLE movmatr (
  codditt varchar(12) NOT NULL,
  mma_tipork varchar(1) NOT NULL,
  mma_anno smallint NOT NULL,
  mma_serie varchar(3) NOT NULL,
  mma_numdoc integer NOT NULL,
  mma_riga integer NOT NULL,
  mma_matric varchar(40) NOT NULL,
  mma_quant numeric(18,6) NOT NULL DEFAULT 1,
  PRIMARY KEY (codditt, mma_tipork, mma_anno, mma_serie, mma_numdoc, mma_riga, mma_matric)
);

-- anagrafica lotti (ValCodiceDb: codice = lotto, strPar1 = articolo); alo_lottox = codice alfanumerico
CREATE TABLE analotti (
  codditt varchar(12) NOT NULL,
  alo_lotto integer NOT NULL,
  alo_codart varchar(50) NOT NULL,
  alo_lottox varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, alo_lotto, alo_codart)
);

-- stampa matricole (RiempiTTStMatr): una riga per matricola movimentata, per istanza di stampa
CREATE TABLE ttstmatr (
  instid integer NOT NULL,
  st_progr integer GENERATED BY DEFAULT AS IDENTITY,
  codditt varchar(12) NOT NULL,
  st_codart varchar(50) NOT NULL DEFAULT '',
  st_descr varchar(40) NOT NULL DEFAULT '',
  st_fase smallint NOT NULL DEFAULT 0,
  st_matric varchar(40) NOT NULL DEFAULT '',
  st_magaz smallint NOT NULL DEFAULT 0,
  st_datdoc timestamp NOT NULL DEFAULT '1900-01-01',
  st_tipork varchar(1) NOT NULL DEFAULT ' ',
  st_anno smallint NOT NULL DEFAULT 0,
  st_serie varchar(3) NOT NULL DEFAULT ' ',
  st_numdoc integer NOT NULL DEFAULT 0,
  st_riga integer NOT NULL DEFAULT 0,
  st_conto integer NOT NULL DEFAULT 0,
  st_causale smallint NOT NULL DEFAULT 0,
  st_quant numeric(18,6) NOT NULL DEFAULT 0,
  st_saldo numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (instid, st_progr)
);

-- stampa lotti (RiempiTTStMats): una riga per movimento con lotto, per istanza di stampa
CREATE TABLE ttstmats (
  instid integer NOT NULL,
  st_progr integer GENERATED BY DEFAULT AS IDENTITY,
  codditt varchar(12) NOT NULL,
  st_codart varchar(50) NOT NULL DEFAULT '',
  st_descr varchar(40) NOT NULL DEFAULT '',
  st_fase smallint NOT NULL DEFAULT 0,
  st_lotto integer NOT NULL DEFAULT 0,
  st_lottox varchar(50) NOT NULL DEFAULT '',
  st_magaz smallint NOT NULL DEFAULT 0,
  st_datdoc timestamp NOT NULL DEFAULT '1900-01-01',
  st_tipork varchar(1) NOT NULL DEFAULT ' ',
  st_anno smallint NOT NULL DEFAULT 0,
  st_serie varchar(3) NOT NULL DEFAULT ' ',
  st_numdoc integer NOT NULL DEFAULT 0,
  st_riga integer NOT NULL DEFAULT 0,
  st_conto integer NOT NULL DEFAULT 0,
  st_causale smallint NOT NULL DEFAULT 0,
  st_quant numeric(18,6) NOT NULL DEFAULT 0,
  st_saldo numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (instid, st_progr)
);

-- tabella ricarichi per aggiornamento prezzi: ricarico % e arrotondamento dei listini 1..8
CREATE TABLE tabpdon (
  tb_codpdon smallint NOT NULL,
  tb_despdon varchar(30) NOT NULL DEFAULT '',
  tb_rica_1 numeric(9,4) NOT NULL DEFAULT 0,
  tb_rica_2 numeric(9,4) NOT NULL DEFAULT 0,
  tb_rica_3 numeric(9,4) NOT NULL DEFAULT 0,
  tb_rica_4 numeric(9,4) NOT NULL DEFAULT 0,
  tb_rica_5 numeric(9,4) NOT NULL DEFAULT 0,
  tb_rica_6 numeric(9,4) NOT NULL DEFAULT 0,
  tb_rica_7 numeric(9,4) NOT NULL DEFAULT 0,
  tb_rica_8 numeric(9,4) NOT NULL DEFAULT 0,
  tb_arro_1 numeric(18,6) NOT NULL DEFAULT 0,
  tb_arro_2 numeric(18,6) NOT NULL DEFAULT 0,
  tb_arro_3 numeric(18,6) NOT NULL DEFAULT 0,
  tb_arro_4 numeric(18,6) NOT NULL DEFAULT 0,
  tb_arro_5 numeric(18,6) NOT NULL DEFAULT 0,
  tb_arro_6 numeric(18,6) NOT NULL DEFAULT 0,
  tb_arro_7 numeric(18,6) NOT NULL DEFAULT 0,
  tb_arro_8 numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (tb_codpdon)
);

-- alert configurati per ditta, programma ed evento (ta_tipoop 0 = ogni operazione)
CREATE TABLE tabalert (
  codditt varchar(12) NOT NULL,
  ta_idalert integer NOT NULL,
  ta_descr varchar(80) NOT NULL DEFAULT '',
  ta_programma varchar(50) NOT NULL DEFAULT '',
  ta_idevento integer NOT NULL DEFAULT 0,
  ta_tipoop smallint NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, ta_idalert)
);

-- destinatari di un alert (utente, computer facoltativo)
CREATE TABLE alertdest (
  codditt varchar(12) NOT NULL,
  ad_idalert integer NOT NULL,
  ad_utente varchar(50) NOT NULL,
  ad_nomepc varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, ad_idalert, ad_utente)
);

-- alert generati: uno per messaggio e destinatario (am_letto 'N' = da leggere)
CREATE TABLE alertmsg (
  codditt varchar(12) NOT NULL,
  am_progr integer GENERATED BY DEFAULT AS IDENTITY,
  am_idalert integer NOT NULL DEFAULT 0,
  am_utente varchar(50) NOT NULL DEFAULT '',
  am_nomepc varchar(50) NOT NULL DEFAULT '',
  am_programma varchar(50) NOT NULL DEFAULT '',
  am_idevento integer NOT NULL DEFAULT 0,
  am_tipoop smallint NOT NULL DEFAULT 0,
  am_datora timestamp NOT NULL DEFAULT now(),
  am_mitt varchar(50) NOT NULL DEFAULT '',
  am_testo text NOT NULL DEFAULT '',
  am_codlead varchar(20) NOT NULL DEFAULT '',
  am_conto varchar(20) NOT NULL DEFAULT '',
  am_letto varchar(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (codditt, am_progr)
);
