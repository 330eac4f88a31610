-- The company database: only the tables and columns the data classes read and write.
CREATE TABLE regprop (
  rp_ditta varchar(12) NOT NULL,
  rp_liv1 varchar(30) NOT NULL,
  rp_liv2 varchar(30) NOT NULL,
  rp_liv3 varchar(30) NOT NULL,
  rp_nomprop varchar(50) NOT NULL,
  rp_valore varchar(255) NULL,
  PRIMARY KEY (rp_ditta, rp_liv1, rp_liv2, rp_liv3, rp_nomprop)
);
CREATE TABLE tabnuma (
  codditt varchar(12) NOT NULL,
  tb_numtipo varchar(2) NOT NULL,
  tb_numserie varchar(3) NOT NULL,
  tb_numanno int NOT NULL,
  tb_numprog int NOT NULL,
  PRIMARY KEY (codditt, tb_numtipo, tb_numserie, tb_numanno)
);
CREATE TABLE tabumis (
  codditt varchar(12) NOT NULL,
  tb_codumis varchar(3) NOT NULL,
  tb_desumis varchar(30) NULL,
  PRIMARY KEY (codditt, tb_codumis)
);
CREATE TABLE tabvalu (
  tb_codvalu int NOT NULL,
  tb_desvalu varchar(30) NULL,
  tb_ndecpru int NOT NULL,
  PRIMARY KEY (tb_codvalu)
);
CREATE TABLE tabmaga (
  codditt varchar(12) NOT NULL,
  tb_codmaga int NOT NULL,
  tb_desmaga varchar(30) NULL,
  tb_flclavo varchar(1) NULL,
  PRIMARY KEY (codditt, tb_codmaga)
);
CREATE TABLE artico (
  codditt varchar(12) NOT NULL,
  ar_codart varchar(50) NOT NULL,
  ar_descr varchar(40) NULL,
  ar_unmis varchar(3) NULL,
  ar_confez2 varchar(3) NULL,
  ar_qtacon2 decimal(18,6) NULL,
  ar_unmis2 varchar(3) NULL,
  ar_conver decimal(18,6) NULL,
  ar_formula varchar(255) NULL,
  ar_um4 varchar(3) NULL,
  ar_umintra2 varchar(1) NULL,
  ar_umpdapr varchar(1) NULL,
  ar_umpdapra varchar(1) NULL,
  ar_pesolor decimal(18,6) NULL,
  ar_pesonet decimal(18,6) NULL,
  ar_coddb varchar(50) NULL,
  ar_tipoopz varchar(1) NULL,
  ar_rrfence int NULL,
  ar_fcorrlt decimal(18,6) NULL,
  ar_desint varchar(40) NULL,
  ar_codiva int NULL,
  ar_contros int NULL,
  ar_note varchar(255) NULL,
  ar_forn int NULL,
  ar_famprod varchar(10) NULL,
  ar_perqta decimal(18,6) NULL,
  ar_stainv varchar(1) NULL,
  ar_consmrp varchar(1) NULL,
  ar_pesoca decimal(18,6) NULL,
  ar_gesfasi varchar(1) NULL,
  ar_gesvar varchar(1) NULL,
  ar_codtagl int NULL,
  ar_tipo varchar(1) NULL,
  ar_gescomm varchar(1) NULL,
  ar_makebuy varchar(1) NULL,
  PRIMARY KEY (codditt, ar_codart)
);
CREATE TABLE distbas (
  codditt varchar(12) NOT NULL,
  db_coddb varchar(50) NOT NULL,
  db_fascialiv int NULL,
  db_fantasma varchar(1) NULL,
  PRIMARY KEY (codditt, db_coddb)
);
CREATE TABLE movdis (
  codditt varchar(12) NOT NULL,
  md_coddb varchar(50) NOT NULL,
  md_riga int NOT NULL,
  md_codfigli varchar(50) NULL,
  md_unmis varchar(3) NULL,
  md_quant decimal(18,6) NULL,
  md_ump varchar(3) NULL,
  md_quantump decimal(18,6) NULL,
  md_tipofigl varchar(1) NULL,
  md_sfrido decimal(18,6) NULL,
  md_sottopr varchar(1) NULL,
  md_perpz decimal(18,6) NULL,
  md_note varchar(255) NULL,
  md_formula varchar(255) NULL,
  md_dtinval datetime NULL,
  md_dtfival datetime NULL,
  md_proven varchar(1) NULL,
  md_codmaga int NULL,
  md_ultmaga int NULL,
  md_commeca int NULL,
  md_filtart varchar(50) NULL,
  md_filtart2 varchar(50) NULL,
  md_perpian decimal(18,6) NULL,
  md_perpian2 decimal(18,6) NULL,
  md_ritardo int NULL,
  md_faseiniz int NULL,
  md_coclie int NULL,
  md_lottoin int NULL,
  md_lottofi int NULL,
  md_misura1 decimal(18,6) NULL,
  md_misura2 decimal(18,6) NULL,
  md_misura3 decimal(18,6) NULL,
  md_interr varchar(1) NULL,
  md_fasefigli int NULL,
  md_tctipo varchar(1) NULL,
  md_tcindtagl int NULL,
  PRIMARY KEY (codditt, md_coddb, md_riga)
);
CREATE TABLE movdichi (
  codditt varchar(12) NOT NULL,
  mdc_coddb varchar(50) NOT NULL,
  mdc_riga int NOT NULL,
  mdc_codchia varchar(20) NOT NULL,
  mdc_valchia varchar(50) NOT NULL,
  PRIMARY KEY (codditt, mdc_coddb, mdc_riga, mdc_codchia, mdc_valchia)
);
CREATE TABLE compchi (
  codditt varchar(12) NOT NULL,
  cch_codart varchar(50) NOT NULL,
  cch_codchia varchar(20) NOT NULL,
  cch_valchia varchar(50) NULL,
  PRIMARY KEY (codditt, cch_codart, cch_codchia)
);
CREATE TABLE cicli (
  codditt varchar(12) NOT NULL,
  dd_coddb varchar(50) NOT NULL,
  dd_riga int NOT NULL,
  dd_fase int NULL,
  dd_codcent int NULL,
  dd_dtinval datetime NULL,
  dd_dtfival datetime NULL,
  dd_filtart varchar(50) NULL,
  dd_filtart2 varchar(50) NULL,
  dd_coclie int NULL,
  dd_commeca int NULL,
  dd_terzista int NULL,
  dd_magcent int NULL,
  dd_magtran int NULL,
  PRIMARY KEY (codditt, dd_coddb, dd_riga)
);
CREATE TABLE ciclichi (
  codditt varchar(12) NOT NULL,
  ddc_coddb varchar(50) NOT NULL,
  ddc_riga int NOT NULL,
  ddc_codchia varchar(20) NOT NULL,
  ddc_valchia varchar(50) NOT NULL,
  PRIMARY KEY (codditt, ddc_coddb, ddc_riga, ddc_codchia, ddc_valchia)
);
CREATE TABLE tabcent (
  codditt varchar(12) NOT NULL,
  tb_codcent int NOT NULL,
  tb_ccodcontr int NULL,
  PRIMARY KEY (codditt, tb_codcent)
);
CREATE TABLE tabcove (
  codditt varchar(12) NOT NULL,
  tb_codcove int NOT NULL,
  tb_concova int NULL,
  PRIMARY KEY (codditt, tb_codcove)
);
CREATE TABLE artfasi (
  codditt varchar(12) NOT NULL,
  af_codart varchar(50) NOT NULL,
  af_fase int NOT NULL,
  af_makebuy varchar(1) NULL,
  PRIMARY KEY (codditt, af_codart, af_fase)
);
CREATE TABLE movdistc (
  codditt varchar(12) NOT NULL,
  mdc_coddb varchar(50) NOT NULL,
  mdc_riga int NOT NULL,
  mdc_tccodvarp varchar(20) NOT NULL,
  mdc_tccodvarf varchar(20) NULL,
  PRIMARY KEY (codditt, mdc_coddb, mdc_riga, mdc_tccodvarp)
);
CREATE TABLE movdistt (
  codditt varchar(12) NOT NULL,
  mdt_coddb varchar(50) NOT NULL,
  mdt_riga int NOT NULL,
  mdt_tcindtaglp int NOT NULL,
  mdt_tccodvarf varchar(20) NULL,
  mdt_tctagliaf varchar(20) NULL,
  mdt_tcindtaglf int NULL,
  PRIMARY KEY (codditt, mdt_coddb, mdt_riga, mdt_tcindtaglp)
);
