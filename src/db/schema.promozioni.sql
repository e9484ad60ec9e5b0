-- Promozioni, tessere, omaggi e passi CRM di CLELBMENU.37 (strato dati CLDLBMENU.Promozioni.vb).

-- promozioni: tb_tipopr e' la lettera del tipo (V, Q, T, U, M, N, P, L, D, E, O, X, Y, Z, W, F, A);
-- tb_codrere reparto e tb_codstab negozio (0 = tutti); tb_orini/tb_orfin fascia oraria
CREATE TABLE tabrepr (
  codditt varchar(12) NOT NULL,
  tb_codrepr integer NOT NULL,
  tb_desrepr varchar(60) NOT NULL DEFAULT '',
  tb_tipopr varchar(1) NOT NULL DEFAULT ' ',
  tb_codrere integer NOT NULL DEFAULT 0,
  tb_codstab integer NOT NULL DEFAULT 0,
  tb_datini timestamp NOT NULL DEFAULT '1900-01-01',
  tb_datfin timestamp NOT NULL DEFAULT '2099-12-31',
  tb_orini numeric(6,2) NOT NULL DEFAULT 0,
  tb_orfin numeric(6,2) NOT NULL DEFAULT 24,
  tb_fllun varchar(1) NOT NULL DEFAULT 'S',
  tb_flmar varchar(1) NOT NULL DEFAULT 'S',
  tb_flmer varchar(1) NOT NULL DEFAULT 'S',
  tb_flgio varchar(1) NOT NULL DEFAULT 'S',
  tb_flven varchar(1) NOT NULL DEFAULT 'S',
  tb_flsab varchar(1) NOT NULL DEFAULT 'S',
  tb_fldom varchar(1) NOT NULL DEFAULT 'S',
  tb_fltutti varchar(1) NOT NULL DEFAULT 'S',
  tb_codart varchar(50) NOT NULL DEFAULT '',
  tb_codlsar integer NOT NULL DEFAULT 0,
  tb_gruppo integer NOT NULL DEFAULT 0,
  tb_sotgru integer NOT NULL DEFAULT 0,
  tb_codcfam varchar(6) NOT NULL DEFAULT '',
  tb_valmin numeric(18,6) NOT NULL DEFAULT 0,
  tb_valric numeric(18,6) NOT NULL DEFAULT 0,
  tb_qtaric numeric(18,6) NOT NULL DEFAULT 0,
  tb_ptiacc integer NOT NULL DEFAULT 0,
  tb_sconto numeric(9,4) NOT NULL DEFAULT 0,
  tb_scont1 numeric(9,4) NOT NULL DEFAULT 0,
  tb_scont2 numeric(9,4) NOT NULL DEFAULT 0,
  tb_scont3 numeric(9,4) NOT NULL DEFAULT 0,
  tb_scont4 numeric(9,4) NOT NULL DEFAULT 0,
  tb_scont5 numeric(9,4) NOT NULL DEFAULT 0,
  tb_scont6 numeric(9,4) NOT NULL DEFAULT 0,
  tb_scontv numeric(18,6) NOT NULL DEFAULT 0,
  tb_quantm numeric(18,6) NOT NULL DEFAULT 0,
  tb_quantn numeric(18,6) NOT NULL DEFAULT 0,
  tb_valomg numeric(18,6) NOT NULL DEFAULT 0,
  tb_codlist integer NOT NULL DEFAULT 0,
  tb_flscontsup varchar(1) NOT NULL DEFAULT 'N',
  tb_flnosconti varchar(1) NOT NULL DEFAULT 'N',
  tb_nprdoc integer NOT NULL DEFAULT 0,
  tb_npromo integer NOT NULL DEFAULT 0,
  tb_nprclie integer NOT NULL DEFAULT 0,
  tb_artomg varchar(50) NOT NULL DEFAULT '',
  tb_artqta numeric(18,6) NOT NULL DEFAULT 0,
  tb_lsaromg integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tb_codrepr)
);

-- tipi tessera (0 = tipo generico, per tutti)
CREATE TABLE tabrett (
  codditt varchar(12) NOT NULL,
  tb_codrett integer NOT NULL,
  tb_desrett varchar(60) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, tb_codrett)
);

-- promozioni di ciascun tipo tessera
CREATE TABLE tessrepr (
  codditt varchar(12) NOT NULL,
  trp_codrett integer NOT NULL,
  trp_codrepr integer NOT NULL,
  PRIMARY KEY (codditt, trp_codrett, trp_codrepr)
);

-- promozioni assegnate al singolo cliente (derivate da un premio)
CREATE TABLE clierepr (
  codditt varchar(12) NOT NULL,
  crp_conto integer NOT NULL,
  crp_codrepr integer NOT NULL,
  PRIMARY KEY (codditt, crp_conto, crp_codrepr)
);

-- contratti (tessere) di clienti e agenti: il tipo tessera e il periodo di validita'
CREATE TABLE contratti (
  codditt varchar(12) NOT NULL,
  ct_codcont integer NOT NULL,
  ct_codrett integer NOT NULL DEFAULT 0,
  ct_conto integer NOT NULL DEFAULT 0,
  ct_coddest integer NOT NULL DEFAULT 0,
  ct_codage integer NOT NULL DEFAULT 0,
  ct_datini timestamp NOT NULL DEFAULT '1900-01-01',
  ct_datfin timestamp NOT NULL DEFAULT '2099-12-31',
  PRIMARY KEY (codditt, ct_codcont)
);

-- liste di articoli (filtro promozione tb_codlsar, omaggi tb_lsaromg): lsa_esist e' la quantita'
CREATE TABLE listsar (
  codditt varchar(12) NOT NULL,
  lsa_codlsar integer NOT NULL,
  lsa_codart varchar(50) NOT NULL,
  lsa_esist numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, lsa_codlsar, lsa_codart)
);

-- articoli
CREATE TABLE artico (
  codditt varchar(12) NOT NULL,
  ar_codart varchar(50) NOT NULL,
  ar_descr varchar(60) NOT NULL DEFAULT '',
  ar_codiva smallint NOT NULL DEFAULT 0,
  ar_gruppo integer NOT NULL DEFAULT 0,
  ar_sotgru integer NOT NULL DEFAULT 0,
  ar_codcfam varchar(6) NOT NULL DEFAULT '',
  ar_polriord varchar(1) NOT NULL DEFAULT ' ',
  ar_minord numeric(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, ar_codart)
);

-- documenti di magazzino: testata (cliente) e righe con le promozioni applicate
CREATE TABLE testmag (
  codditt varchar(12) NOT NULL,
  tm_tipork varchar(1) NOT NULL,
  tm_anno smallint NOT NULL,
  tm_serie varchar(3) NOT NULL DEFAULT ' ',
  tm_numdoc integer NOT NULL,
  tm_conto integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc)
);

CREATE TABLE movmag (
  codditt varchar(12) NOT NULL,
  mm_tipork varchar(1) NOT NULL,
  mm_anno smallint NOT NULL,
  mm_serie varchar(3) NOT NULL DEFAULT ' ',
  mm_numdoc integer NOT NULL,
  mm_riga integer NOT NULL,
  mm_codart varchar(50) NOT NULL DEFAULT '',
  mm_quant numeric(18,6) NOT NULL DEFAULT 0,
  mm_codrepr1 integer NOT NULL DEFAULT 0,
  mm_codrepr2 integer NOT NULL DEFAULT 0,
  mm_codrepr3 integer NOT NULL DEFAULT 0,
  mm_codrepr4 integer NOT NULL DEFAULT 0,
  mm_codrepr5 integer NOT NULL DEFAULT 0,
  mm_codrepr6 integer NOT NULL DEFAULT 0,
  mm_codrepr1out integer NOT NULL DEFAULT 0,
  mm_codrepr2out integer NOT NULL DEFAULT 0,
  mm_codrepr3out integer NOT NULL DEFAULT 0,
  mm_codrepr4out integer NOT NULL DEFAULT 0,
  mm_codrepr5out integer NOT NULL DEFAULT 0,
  mm_codrepr6out integer NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);

-- status commerciali (CRM)
CREATE TABLE tabstco (
  codditt varchar(12) NOT NULL,
  tb_codstco integer NOT NULL,
  tb_desstco varchar(60) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, tb_codstco)
);

-- tipi attivita' CRM: tipo di default per le attivita' automatiche
-- (tb_defoppo nuova opportunita' "U", tb_deforga cambio organizzazione "C", tb_defstco cambio status "S")
CREATE TABLE tabtaco (
  codditt varchar(12) NOT NULL,
  tb_codtaco integer NOT NULL,
  tb_destaco varchar(60) NOT NULL DEFAULT '',
  tb_defoppo varchar(1) NOT NULL DEFAULT 'N',
  tb_deforga varchar(1) NOT NULL DEFAULT 'N',
  tb_defstco varchar(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (codditt, tb_codtaco)
);

-- attivita' CRM: ca_progr assegnato dal database; ca_oraes in ore e centesimi
CREATE TABLE cract (
  codditt varchar(12) NOT NULL,
  ca_progr integer GENERATED BY DEFAULT AS IDENTITY,
  ca_codlead integer NOT NULL DEFAULT 0,
  ca_codoppo integer NOT NULL DEFAULT 0,
  ca_organig integer NOT NULL DEFAULT 0,
  ca_oggetto varchar(255) NOT NULL DEFAULT '',
  ca_codtaco integer NOT NULL DEFAULT 0,
  ca_status varchar(1) NOT NULL DEFAULT ' ',
  ca_note text NOT NULL DEFAULT '',
  ca_ultagg timestamp NOT NULL DEFAULT '1900-01-01',
  ca_opnome varchar(50) NOT NULL DEFAULT '',
  ca_dataes timestamp NOT NULL DEFAULT '1900-01-01',
  ca_oraes numeric(9,4) NOT NULL DEFAULT 0,
  ca_opnomeinc varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, ca_progr)
);

-- lead (le_codlead -1 = lead fittizio, "nessun lead")
CREATE TABLE leads (
  codditt varchar(12) NOT NULL,
  le_codlead integer NOT NULL,
  le_descont varchar(100) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, le_codlead)
);

-- organizzazione del lead: og_coperat e' l'operatore (guest) del contatto
CREATE TABLE organig (
  codditt varchar(12) NOT NULL,
  og_progr integer NOT NULL,
  og_codlead integer NOT NULL DEFAULT -1,
  og_coperat varchar(50) NOT NULL DEFAULT '',
  PRIMARY KEY (codditt, og_progr)
);

-- accessi degli operatori CRM ai lead (opcr_crmvis 'N' = non visibile in CRM)
CREATE TABLE opercrm (
  codditt varchar(12) NOT NULL,
  opcr_opnome varchar(50) NOT NULL,
  opcr_codlead integer NOT NULL,
  opcr_crmvis varchar(1) NOT NULL DEFAULT 'S',
  PRIMARY KEY (codditt, opcr_opnome, opcr_codlead)
);

-- relazioni tra due operatori, senza verso: rl_opnome1 <= rl_opnome2
CREATE TABLE relazioni (
  rl_opnome1 varchar(50) NOT NULL,
  rl_opnome2 varchar(50) NOT NULL,
  PRIMARY KEY (rl_opnome1, rl_opnome2)
);
