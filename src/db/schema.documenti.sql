-- Schema dei documenti (calcolo documento, fattura differita da DDT, bolli, scadenze,
-- spese di trasporto, data valuta, cancellazione registrazione di prima nota).
-- Tabelle tab*, anagra, artico: per ValCodiceDb la prima colonna della chiave (oltre a codditt) e' il codice,
-- la prima fuori chiave la descrizione.

-- condizioni di pagamento (ValCodiceDb "TABPAGA"); tb_flcondp 'S' = rate personalizzate (tb_*_1..6)
CREATE TABLE tabpaga (
  codditt varchar(12) NOT NULL,
  tb_codpaga smallint NOT NULL,
  tb_despaga varchar(40) NOT NULL DEFAULT '',
  tb_tippaga smallint NOT NULL DEFAULT 0,
  tb_numrate smallint NOT NULL DEFAULT 1,
  tb_gioiniz smallint NOT NULL DEFAULT 0,
  tb_gioiniz2 smallint NOT NULL DEFAULT 0,
  tb_gioperi smallint NOT NULL DEFAULT 0,
  tb_prirata smallint NOT NULL DEFAULT 0,
  tb_decpaga smallint NOT NULL DEFAULT 0,
  tb_giofiss smallint NOT NULL DEFAULT 0,
  tb_mesees1 smallint NOT NULL DEFAULT 0,
  tb_mesees2 smallint NOT NULL DEFAULT 0,
  tb_shiftm varchar(1) NOT NULL DEFAULT 'N',
  tb_flcondp varchar(1) NOT NULL DEFAULT 'N',
  tb_tipp_1 smallint NOT NULL DEFAULT 0,
  tb_tipp_2 smallint NOT NULL DEFAULT 0,
  tb_tipp_3 smallint NOT NULL DEFAULT 0,
  tb_tipp_4 smallint NOT NULL DEFAULT 0,
  tb_tipp_5 smallint NOT NULL DEFAULT 0,
  tb_tipp_6 smallint NOT NULL DEFAULT 0,
  tb_quota_1 numeric(9,4) NOT NULL DEFAULT 0,
  tb_quota_2 numeric(9,4) NOT NULL DEFAULT 0,
  tb_quota_3 numeric(9,4) NOT NULL DEFAULT 0,
  tb_quota_4 numeric(9,4) NOT NULL DEFAULT 0,
  tb_quota_5 numeric(9,4) NOT NULL DEFAULT 0,
  tb_quota_6 numeric(9,4) NOT NULL DEFAULT 0,
  tb_giorni_1 smallint NOT NULL DEFAULT 0,
  tb_giorni_2 smallint NOT NULL DEFAULT 0,
  tb_giorni_3 smallint NOT NULL DEFAULT 0,
  tb_giorni_4 smallint NOT NULL DEFAULT 0,
  tb_giorni_5 smallint NOT NULL DEFAULT 0,
  tb_giorni_6 smallint NOT NULL DEFAULT 0,
  tb_base_1 varchar(1) NOT NULL DEFAULT ' ',
  tb_base_2 varchar(1) NOT NULL DEFAULT ' ',
  tb_base_3 varchar(1) NOT NULL DEFAULT ' ',
  tb_base_4 varchar(1) NOT NULL DEFAULT ' ',
  tb_base_5 varchar(1) NOT NULL DEFAULT ' ',
  tb_base_6 varchar(1) NOT NULL DEFAULT ' ',
  tb_datafdec timestamp,
  tb_ggcalend varchar(1) NOT NULL DEFAULT ' ',
  tb_speinca numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tb_codpaga)
);

-- imposta di bollo (ValCodiceDb "TABBOTR", codice 1); tb_datfinimpboes '1900-01-01' = data vuota
CREATE TABLE tabbotr (
  codditt varchar(12) NOT NULL,
  tb_codbotr smallint NOT NULL,
  tb_desbotr varchar(40) NOT NULL DEFAULT '',
  tb_impboes numeric(18,6) NOT NULL DEFAULT 0,
  tb_impboes1 numeric(18,6) NOT NULL DEFAULT 0,
  tb_datfinimpboes timestamp NOT NULL DEFAULT '1900-01-01',
  tb_impftes numeric(18,6) NOT NULL DEFAULT 0,
  tb_codesb_1 smallint NOT NULL DEFAULT 0,
  tb_codesb_2 smallint NOT NULL DEFAULT 0,
  tb_codesb_3 smallint NOT NULL DEFAULT 0,
  tb_codesb_4 smallint NOT NULL DEFAULT 0,
  tb_codesb_5 smallint NOT NULL DEFAULT 0,
  tb_codesb_6 smallint NOT NULL DEFAULT 0,
  tb_codesb_7 smallint NOT NULL DEFAULT 0,
  tb_codesb_8 smallint NOT NULL DEFAULT 0,
  tb_botrita numeric(9,4) NOT NULL DEFAULT 0,
  tb_botrest numeric(9,4) NOT NULL DEFAULT 0,
  tb_arrot numeric(18,6) NOT NULL DEFAULT 0,
  tb_minimo numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tb_codbotr)
);

-- varie a partita delle righe di prima nota (ValCodiceDb "TABVPAR"): 'S' = entra nella base
CREATE TABLE tabvpar (
  codditt varchar(12) NOT NULL,
  tb_codvpar varchar(3) NOT NULL,
  tb_desvpar varchar(40) NOT NULL DEFAULT '',
  tb_apprit varchar(1) NOT NULL DEFAULT 'N',
  tb_appcascom varchar(1) NOT NULL DEFAULT 'N',
  tb_appspegen varchar(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (codditt, tb_codvpar)
);

-- clienti/fornitori (ValCodiceDb "ANAGRA"): mesi esclusi e giorno fisso delle scadenze
CREATE TABLE anagra (
  codditt varchar(12) NOT NULL,
  an_conto integer NOT NULL,
  an_descr1 varchar(60) NOT NULL DEFAULT '',
  an_mesees1 smallint NOT NULL DEFAULT 0,
  an_mesees2 smallint NOT NULL DEFAULT 0,
  an_giofiss smallint NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, an_conto)
);

-- articoli: pesi unitari lordo e netto (CercaPesi)
CREATE TABLE artico (
  codditt varchar(12) NOT NULL,
  ar_codart varchar(50) NOT NULL,
  ar_descr varchar(60) NOT NULL DEFAULT '',
  ar_pesolor numeric(18,6) NOT NULL DEFAULT 0,
  ar_pesonet numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, ar_codart)
);

-- righe dei documenti di magazzino (DDT letti dalla fattura differita)
CREATE TABLE movmag (
  codditt varchar(12) NOT NULL,
  mm_tipork varchar(1) NOT NULL,
  mm_anno smallint NOT NULL,
  mm_serie varchar(3) NOT NULL DEFAULT ' ',
  mm_numdoc integer NOT NULL,
  mm_riga integer NOT NULL,
  mm_codart varchar(50) NOT NULL DEFAULT '',
  mm_quant numeric(18,6) NOT NULL DEFAULT 0,
  mm_colli numeric(18,6) NOT NULL DEFAULT 0,
  mm_umprz varchar(1) NOT NULL DEFAULT 'N',
  mm_perqta numeric(18,6) NOT NULL DEFAULT 1,
  mm_prezzo numeric(18,6) NOT NULL DEFAULT 0,
  mm_prezvalc numeric(18,6) NOT NULL DEFAULT 0,
  mm_preziva numeric(18,6) NOT NULL DEFAULT 0,
  mm_scont1 numeric(9,4) NOT NULL DEFAULT 0,
  mm_scont2 numeric(9,4) NOT NULL DEFAULT 0,
  mm_scont3 numeric(9,4) NOT NULL DEFAULT 0,
  mm_scont4 numeric(9,4) NOT NULL DEFAULT 0,
  mm_scont5 numeric(9,4) NOT NULL DEFAULT 0,
  mm_scont6 numeric(9,4) NOT NULL DEFAULT 0,
  mm_scontp numeric(9,4) NOT NULL DEFAULT 0,
  mm_scontv numeric(18,6) NOT NULL DEFAULT 0,
  mm_valore numeric(18,6) NOT NULL DEFAULT 0,
  mm_vprovv numeric(18,6) NOT NULL DEFAULT 0,
  mm_vprovv2 numeric(18,6) NOT NULL DEFAULT 0,
  mm_codiva smallint NOT NULL DEFAULT 0,
  mm_controp integer NOT NULL DEFAULT 0,
  mm_stasino varchar(1) NOT NULL DEFAULT 'S',
  mm_acnum integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);

-- tariffe di trasporto per vettore e porto (LeggiSpeTrasp): st_addclie V valore / P peso,
-- st_percval e st_percvalcs V importi / P percentuali
CREATE TABLE spetrasp (
  codditt varchar(12) NOT NULL,
  st_codvett smallint NOT NULL,
  st_porto varchar(3) NOT NULL,
  st_addclie varchar(1) NOT NULL DEFAULT ' ',
  st_percval varchar(1) NOT NULL DEFAULT ' ',
  st_percvalcs varchar(1) NOT NULL DEFAULT ' ',
  st_fisso numeric(18,6) NOT NULL DEFAULT 0,
  st_minimo numeric(18,6) NOT NULL DEFAULT 0,
  st_base1 numeric(18,6) NOT NULL DEFAULT 0,
  st_base2 numeric(18,6) NOT NULL DEFAULT 0,
  st_base3 numeric(18,6) NOT NULL DEFAULT 0,
  st_base4 numeric(18,6) NOT NULL DEFAULT 0,
  st_base5 numeric(18,6) NOT NULL DEFAULT 0,
  st_base6 numeric(18,6) NOT NULL DEFAULT 0,
  st_base7 numeric(18,6) NOT NULL DEFAULT 0,
  st_base8 numeric(18,6) NOT NULL DEFAULT 0,
  st_val1 numeric(18,6) NOT NULL DEFAULT 0,
  st_val2 numeric(18,6) NOT NULL DEFAULT 0,
  st_val3 numeric(18,6) NOT NULL DEFAULT 0,
  st_val4 numeric(18,6) NOT NULL DEFAULT 0,
  st_val5 numeric(18,6) NOT NULL DEFAULT 0,
  st_val6 numeric(18,6) NOT NULL DEFAULT 0,
  st_val7 numeric(18,6) NOT NULL DEFAULT 0,
  st_val8 numeric(18,6) NOT NULL DEFAULT 0,
  st_val9 numeric(18,6) NOT NULL DEFAULT 0,
  st_fissocs numeric(18,6) NOT NULL DEFAULT 0,
  st_minimocs numeric(18,6) NOT NULL DEFAULT 0,
  st_basecs1 numeric(18,6) NOT NULL DEFAULT 0,
  st_basecs2 numeric(18,6) NOT NULL DEFAULT 0,
  st_basecs3 numeric(18,6) NOT NULL DEFAULT 0,
  st_basecs4 numeric(18,6) NOT NULL DEFAULT 0,
  st_basecs5 numeric(18,6) NOT NULL DEFAULT 0,
  st_basecs6 numeric(18,6) NOT NULL DEFAULT 0,
  st_basecs7 numeric(18,6) NOT NULL DEFAULT 0,
  st_basecs8 numeric(18,6) NOT NULL DEFAULT 0,
  st_valcs1 numeric(18,6) NOT NULL DEFAULT 0,
  st_valcs2 numeric(18,6) NOT NULL DEFAULT 0,
  st_valcs3 numeric(18,6) NOT NULL DEFAULT 0,
  st_valcs4 numeric(18,6) NOT NULL DEFAULT 0,
  st_valcs5 numeric(18,6) NOT NULL DEFAULT 0,
  st_valcs6 numeric(18,6) NOT NULL DEFAULT 0,
  st_valcs7 numeric(18,6) NOT NULL DEFAULT 0,
  st_valcs8 numeric(18,6) NOT NULL DEFAULT 0,
  st_valcs9 numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, st_codvett, st_porto)
);

-- banche: tb_conbanc = conto di contabilita' generale della banca (GetBancaFromConto)
CREATE TABLE tabbanc (
  codditt varchar(12) NOT NULL,
  tb_codbanc smallint NOT NULL,
  tb_desbanc varchar(40) NOT NULL DEFAULT '',
  tb_conbanc integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tb_codbanc)
);

-- condizioni di valuta per banca e causale contabile (GetCondban): cb_avaind '+'/'-',
-- cb_valfiss S solari / N lavorativi / D escluse le domeniche
CREATE TABLE condban (
  codditt varchar(12) NOT NULL,
  cb_codbanc smallint NOT NULL,
  cb_causale smallint NOT NULL,
  cb_avaind varchar(1) NOT NULL DEFAULT '+',
  cb_valfiss varchar(1) NOT NULL DEFAULT 'S',
  cb_ggvalu smallint NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, cb_codbanc, cb_causale)
);

-- anagrafica ditta (il codice e' la ditta): tb_azdtultca = data ultimo aggiornamento contabilita' analitica
CREATE TABLE tabanaz (
  codditt varchar(12) NOT NULL,
  tb_azrags1 varchar(60) NOT NULL DEFAULT '',
  tb_azdtultca timestamp NOT NULL DEFAULT '1900-01-01',
  PRIMARY KEY (codditt)
);

-- prima nota: pn_flstgio 'S' = stampata sul libro giornale
CREATE TABLE prinot (
  codditt varchar(12) NOT NULL,
  pn_datreg timestamp NOT NULL,
  pn_numreg integer NOT NULL,
  pn_riga integer NOT NULL,
  pn_flstgio varchar(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (codditt, pn_datreg, pn_numreg, pn_riga)
);

-- righe IVA della registrazione: mi_flstri 'S' = stampata sul registro IVA
CREATE TABLE moviva (
  codditt varchar(12) NOT NULL,
  mi_datreg timestamp NOT NULL,
  mi_numreg integer NOT NULL,
  mi_riga integer NOT NULL,
  mi_flstri varchar(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (codditt, mi_datreg, mi_numreg, mi_riga)
);

-- scadenze (partite); sc_datreg/sc_numreg = registrazione che le ha generate, sc_datsaldo = data del saldo
CREATE TABLE scaden (
  codditt varchar(12) NOT NULL,
  sc_conto integer NOT NULL,
  sc_annpar smallint NOT NULL,
  sc_alfpar varchar(3) NOT NULL DEFAULT ' ',
  sc_numpar integer NOT NULL,
  sc_numrata smallint NOT NULL,
  sc_datsca timestamp NOT NULL DEFAULT '1900-01-01',
  sc_datreg timestamp NOT NULL DEFAULT '1900-01-01',
  sc_numreg integer NOT NULL DEFAULT 0,
  sc_datsaldo timestamp,
  PRIMARY KEY (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata)
);

-- movimenti di contabilita' analitica: pa_idtask <> 0 = agganciato a un task del Project Management
CREATE TABLE priana (
  codditt varchar(12) NOT NULL,
  pa_progr integer NOT NULL,
  pa_datreg timestamp NOT NULL DEFAULT '1900-01-01',
  pa_numreg integer NOT NULL DEFAULT 0,
  pa_idtask integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, pa_progr)
);

-- movimenti di contabilita' analitica collegati alla prima nota (pa2_datreg/pa2_numreg)
CREATE TABLE priana2 (
  codditt varchar(12) NOT NULL,
  pa2_progr integer NOT NULL,
  pa2_rigarg smallint NOT NULL,
  pa2_datreg timestamp NOT NULL DEFAULT '1900-01-01',
  pa2_numreg integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, pa2_progr, pa2_rigarg)
);

-- compensi professionisti (ritenute) collegati alla registrazione di prima nota
CREATE TABLE ritenut (
  codditt varchar(12) NOT NULL,
  rt_progr integer NOT NULL,
  rt_datreg timestamp NOT NULL DEFAULT '1900-01-01',
  rt_numreg integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, rt_progr)
);

-- pagamenti compensi professionisti collegati alla registrazione di prima nota
CREATE TABLE pagcomp (
  codditt varchar(12) NOT NULL,
  pc_progr integer NOT NULL,
  pc_datreg timestamp NOT NULL DEFAULT '1900-01-01',
  pc_numreg integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, pc_progr)
);

-- movimenti cespiti collegati alla registrazione di prima nota
CREATE TABLE movcesp (
  codditt varchar(12) NOT NULL,
  mc_progr integer NOT NULL,
  mc_datreg timestamp NOT NULL DEFAULT '1900-01-01',
  mc_numreg integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, mc_progr)
);

-- fatture professionisti collegati alla registrazione di prima nota
CREATE TABLE prfatt (
  codditt varchar(12) NOT NULL,
  pf_progr integer NOT NULL,
  pf_datreg timestamp NOT NULL DEFAULT '1900-01-01',
  pf_numreg integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, pf_progr)
);

-- incassi/pagamenti professionisti collegati alla registrazione di prima nota
CREATE TABLE princpag (
  codditt varchar(12) NOT NULL,
  pp_progr integer NOT NULL,
  pp_datreg timestamp NOT NULL DEFAULT '1900-01-01',
  pp_numreg integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, pp_progr)
);

-- movimenti beni usati collegati alla registrazione di prima nota
CREATE TABLE movusat (
  codditt varchar(12) NOT NULL,
  mu_progr integer NOT NULL,
  mu_datreg timestamp NOT NULL DEFAULT '1900-01-01',
  mu_numreg integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, mu_progr)
);

-- incassi/pagamenti differiti: ab_datsca = scadenza (non ancora scaduti se dopo oggi)
CREATE TABLE abpd (
  codditt varchar(12) NOT NULL,
  ab_progr integer NOT NULL,
  ab_datreg timestamp NOT NULL DEFAULT '1900-01-01',
  ab_numreg integer NOT NULL DEFAULT 0,
  ab_datsca timestamp NOT NULL DEFAULT '1900-01-01',
  PRIMARY KEY (codditt, ab_progr)
);
