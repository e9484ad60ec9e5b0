-- Liste di prelievo (picking) e numeri di commessa: CreaPicking, GeneraNumCommeca.

-- magazzini (ValCodiceDb: esistenza del magazzino del documento)
CREATE TABLE tabmaga (
  tb_codmaga smallint NOT NULL,
  tb_desmaga varchar(40) NOT NULL DEFAULT '',
  PRIMARY KEY (tb_codmaga)
);

-- vettori: tb_desvett letta con la testata del documento
CREATE TABLE tabvett (
  tb_codvett smallint NOT NULL,
  tb_desvett varchar(40) NOT NULL DEFAULT '',
  PRIMARY KEY (tb_codvett)
);

-- tabelle taglie: tb_dest01..24 sono le etichette delle taglie 1..24
CREATE TABLE tabtagl (
  tb_codtagl smallint NOT NULL,
  tb_destagl varchar(40) NOT NULL DEFAULT '',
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

-- anagrafica clienti/fornitori
CREATE TABLE anagra (
  codditt varchar(12) NOT NULL,
  an_conto integer NOT NULL,
  an_descr1 varchar(60) NOT NULL DEFAULT '',
  an_descr2 varchar(60) NOT NULL DEFAULT '',
  an_indir varchar(60) NOT NULL DEFAULT '',
  an_cap varchar(9) NOT NULL DEFAULT '',
  an_citta varchar(50) NOT NULL DEFAULT '',
  an_prov varchar(2) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, an_conto)
);

-- destinazioni diverse: codice destinazione, poi conto
CREATE TABLE destdiv (
  codditt varchar(12) NOT NULL,
  dd_coddest integer NOT NULL,
  dd_conto integer NOT NULL,
  dd_nomdest varchar(60) NOT NULL DEFAULT '',
  dd_nomdest2 varchar(60) NOT NULL DEFAULT '',
  dd_inddest varchar(60) NOT NULL DEFAULT '',
  dd_capdest varchar(9) NOT NULL DEFAULT '',
  dd_locdest varchar(50) NOT NULL DEFAULT '',
  dd_prodest varchar(2) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, dd_coddest, dd_conto)
);

-- articoli
CREATE TABLE artico (
  codditt varchar(12) NOT NULL,
  ar_codart varchar(50) NOT NULL,
  ar_descr varchar(60) NOT NULL DEFAULT '',
  ar_gruppo smallint NOT NULL DEFAULT 0,
  ar_codtagl smallint NOT NULL DEFAULT 0,
  ar_gesubic varchar(1) NOT NULL DEFAULT 'N',
  ar_ubicaz varchar(18) NOT NULL DEFAULT ' ',
  ar_gestmatr varchar(1) NOT NULL DEFAULT 'N',
  ar_geslotti varchar(1) NOT NULL DEFAULT 'N',
  ar_unmis2 varchar(3) NOT NULL DEFAULT ' ',
  ar_conver numeric(18,6) NOT NULL DEFAULT 0,
  ar_confez2 varchar(3) NOT NULL DEFAULT ' ',
  ar_qtacon2 numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, ar_codart)
);

-- anagrafica lotti: numero lotto, poi articolo; alo_lottox e' il codice alfanumerico
CREATE TABLE analotti (
  codditt varchar(12) NOT NULL,
  alo_lotto integer NOT NULL,
  alo_codart varchar(50) NOT NULL,
  alo_lottox varchar(50) NOT NULL DEFAULT ' ',
  PRIMARY KEY (codditt, alo_lotto, alo_codart)
);

-- testata dei documenti di magazzino; tm_idpick = lista di prelievo del documento
CREATE TABLE testmag (
  codditt varchar(12) NOT NULL,
  tm_tipork varchar(1) NOT NULL,
  tm_anno smallint NOT NULL,
  tm_serie varchar(3) NOT NULL DEFAULT ' ',
  tm_numdoc integer NOT NULL,
  tm_datdoc timestamp NOT NULL DEFAULT '1900-01-01',
  tm_conto integer NOT NULL DEFAULT 0,
  tm_conto2 integer NOT NULL DEFAULT 0,
  tm_coddest integer NOT NULL DEFAULT 0,
  tm_magaz smallint NOT NULL DEFAULT 0,
  tm_riferim varchar(50) NOT NULL DEFAULT ' ',
  tm_vettor smallint NOT NULL DEFAULT 0,
  tm_aspetto varchar(40) NOT NULL DEFAULT ' ',
  tm_totcoll integer NOT NULL DEFAULT 0,
  tm_peso numeric(18,6) NOT NULL DEFAULT 0,
  tm_pesonetto numeric(18,6) NOT NULL DEFAULT 0,
  tm_note text NOT NULL DEFAULT '',
  tm_idpick integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc)
);

-- righe dei documenti di magazzino; mm_quant01..24 = quantita' per taglia
CREATE TABLE movmag (
  codditt varchar(12) NOT NULL,
  mm_tipork varchar(1) NOT NULL,
  mm_anno smallint NOT NULL,
  mm_serie varchar(3) NOT NULL DEFAULT ' ',
  mm_numdoc integer NOT NULL,
  mm_riga integer NOT NULL,
  mm_codart varchar(50) NOT NULL DEFAULT '',
  mm_descr varchar(60) NOT NULL DEFAULT '',
  mm_desint varchar(60) NOT NULL DEFAULT '',
  mm_unmis varchar(3) NOT NULL DEFAULT ' ',
  mm_ump varchar(3) NOT NULL DEFAULT ' ',
  mm_colli numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant01 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant02 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant03 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant04 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant05 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant06 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant07 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant08 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant09 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant10 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant11 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant12 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant13 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant14 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant15 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant16 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant17 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant18 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant19 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant20 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant21 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant22 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant23 numeric(18,6) NOT NULL DEFAULT 0,
  mm_quant24 numeric(18,6) NOT NULL DEFAULT 0,
  mm_lotto integer NOT NULL DEFAULT 0,
  mm_matric varchar(40) NOT NULL DEFAULT '',
  mm_stasino varchar(1) NOT NULL DEFAULT 'S',
  mm_note text NOT NULL DEFAULT '',
  mm_fase smallint NOT NULL DEFAULT 0,
  mm_ubicaz varchar(18) NOT NULL DEFAULT ' ',
  mm_commeca integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);

-- matricole delle righe dei documenti (mma_rigaa = progressivo nella riga)
CREATE TABLE movmatr (
  codditt varchar(12) NOT NULL,
  mma_tipork varchar(1) NOT NULL,
  mma_anno smallint NOT NULL,
  mma_serie varchar(3) NOT NULL DEFAULT ' ',
  mma_numdoc integer NOT NULL,
  mma_riga integer NOT NULL,
  mma_rigaa integer NOT NULL,
  mma_matric varchar(40) NOT NULL DEFAULT '',
  mma_quant numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, mma_tipork, mma_anno, mma_serie, mma_numdoc, mma_riga, mma_rigaa)
);

-- codici a barre degli articoli
CREATE TABLE barcode (
  codditt varchar(12) NOT NULL,
  bc_code varchar(50) NOT NULL,
  bc_codart varchar(50) NOT NULL DEFAULT '',
  bc_fase smallint NOT NULL DEFAULT 0,
  bc_unmis varchar(3) NOT NULL DEFAULT ' ',
  bc_quant numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, bc_code)
);

-- testate delle liste di prelievo: una per documento (tp_rigapick), tipo P normale o G groupage
CREATE TABLE testpic (
  codditt varchar(12) NOT NULL,
  tp_idpick integer NOT NULL,
  tp_rigapick integer NOT NULL DEFAULT 0,
  tp_tiporkp varchar(1) NOT NULL DEFAULT 'P',
  tp_conto integer NOT NULL DEFAULT 0,
  tp_mxanno smallint NOT NULL DEFAULT 0,
  tp_mxserie varchar(3) NOT NULL DEFAULT ' ',
  tp_mxnumdoc integer NOT NULL DEFAULT 0,
  tp_mxtipork varchar(1) NOT NULL DEFAULT ' ',
  tp_datdoc timestamp NOT NULL DEFAULT '1900-01-01',
  tp_riferim varchar(50) NOT NULL DEFAULT ' ',
  tp_totcoll integer NOT NULL DEFAULT 0,
  tp_aspetto varchar(40) NOT NULL DEFAULT ' ',
  tp_note text NOT NULL DEFAULT '',
  tp_peso numeric(18,6) NOT NULL DEFAULT 0,
  tp_pesonetto numeric(18,6) NOT NULL DEFAULT 0,
  tp_ultagg timestamp NOT NULL DEFAULT now(),
  tp_opnome varchar(30) NOT NULL DEFAULT ' ',
  tp_totvolume numeric(18,6) NOT NULL DEFAULT 0,
  tp_vistato varchar(1) NOT NULL DEFAULT 'N',
  tp_flchiusa varchar(1) NOT NULL DEFAULT 'N',
  tp_annpar smallint NOT NULL DEFAULT 0,
  tp_numpar integer NOT NULL DEFAULT 0,
  tp_alfpar varchar(3) NOT NULL DEFAULT ' ',
  PRIMARY KEY (codditt, tp_idpick, tp_rigapick)
);

-- righe delle liste di prelievo: mp_rigapick = testata, mp_riga = riga nella lista
CREATE TABLE movpic (
  codditt varchar(12) NOT NULL,
  mp_idpick integer NOT NULL,
  mp_rigapick integer NOT NULL DEFAULT 0,
  mp_riga integer NOT NULL,
  mp_codart varchar(50) NOT NULL DEFAULT '',
  mp_unmis varchar(3) NOT NULL DEFAULT ' ',
  mp_colli numeric(18,6) NOT NULL DEFAULT 0,
  mp_quant numeric(18,6) NOT NULL DEFAULT 0,
  mp_matric varchar(40) NOT NULL DEFAULT ' ',
  mp_lotto integer NOT NULL DEFAULT 0,
  mp_codalflot varchar(50) NOT NULL DEFAULT ' ',
  mp_commeca integer NOT NULL DEFAULT 0,
  mp_ump varchar(3) NOT NULL DEFAULT ' ',
  mp_note text NOT NULL DEFAULT '',
  mp_fase smallint NOT NULL DEFAULT 0,
  mp_ubicaz varchar(18) NOT NULL DEFAULT ' ',
  mp_ultagg timestamp NOT NULL DEFAULT now(),
  mp_tctaglia varchar(10) NOT NULL DEFAULT ' ',
  mp_tcindtagl smallint NOT NULL DEFAULT 0,
  mp_mxanno smallint NOT NULL DEFAULT 0,
  mp_mxnumdoc integer NOT NULL DEFAULT 0,
  mp_mxserie varchar(3) NOT NULL DEFAULT ' ',
  mp_mxtipork varchar(1) NOT NULL DEFAULT ' ',
  mp_mxriga integer NOT NULL DEFAULT 0,
  mp_subriga integer NOT NULL DEFAULT 0,
  mp_idpall integer NOT NULL DEFAULT 0,
  mp_rigapall integer NOT NULL DEFAULT 0,
  mp_numpack varchar(18) NOT NULL DEFAULT ' ',
  mp_barcode varchar(50) NOT NULL DEFAULT ' ',
  mp_barcoder varchar(50) NOT NULL DEFAULT ' ',
  mp_flevas varchar(1) NOT NULL DEFAULT 'C',
  mp_rigapack integer NOT NULL DEFAULT 0,
  mp_flcompl varchar(1) NOT NULL DEFAULT 'N',
  mp_colliriscr numeric(18,6) NOT NULL DEFAULT 0,
  mp_quantriscr numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, mp_idpick, mp_rigapick, mp_riga)
);

-- commesse (scritte da GeneraNumCommeca con ScriviTabellaSemplice)
CREATE TABLE commess (
  codditt varchar(12) NOT NULL,
  co_comme integer NOT NULL,
  co_descr1 varchar(40) NOT NULL DEFAULT '',
  co_descr2 varchar(40) NOT NULL DEFAULT '',
  co_conto integer NOT NULL DEFAULT 0,
  co_dtaper timestamp NOT NULL DEFAULT '1900-01-01',
  co_dtagg timestamp NOT NULL DEFAULT '1900-01-01',
  co_dtchiu timestamp NOT NULL DEFAULT '2099-12-31',
  co_dtscad timestamp NOT NULL DEFAULT '2099-12-31',
  co_note text NOT NULL DEFAULT ' ',
  co_tipork varchar(1) NOT NULL DEFAULT ' ',
  co_anno smallint NOT NULL DEFAULT 0,
  co_serie varchar(3) NOT NULL DEFAULT ' ',
  co_numord integer NOT NULL DEFAULT 0,
  co_riga integer NOT NULL DEFAULT 0,
  co_listmat smallint NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, co_comme)
);

-- sottocommesse: codice sottocommessa, poi commessa
CREATE TABLE subcomm (
  codditt varchar(12) NOT NULL,
  sco_subcommeca varchar(4) NOT NULL,
  sco_commeca integer NOT NULL,
  sco_descr varchar(50) NOT NULL DEFAULT '',
  sco_note text NOT NULL DEFAULT ' ',
  sco_tipork varchar(1) NOT NULL DEFAULT ' ',
  sco_anno smallint NOT NULL DEFAULT 0,
  sco_serie varchar(3) NOT NULL DEFAULT ' ',
  sco_numord integer NOT NULL DEFAULT 0,
  sco_riga integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, sco_subcommeca, sco_commeca)
);

-- budget delle commesse (GeneraNumcommeca_CreaBudget): una testata per commessa
CREATE TABLE budcomm (
  codditt varchar(12) NOT NULL,
  bdc_commeca integer NOT NULL,
  bdc_descr varchar(40) NOT NULL DEFAULT '',
  bdc_datcrea timestamp NOT NULL DEFAULT now(),
  PRIMARY KEY (codditt, bdc_commeca)
);
