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
  ar_gestmatr varchar(1) NULL,
  ar_geslotti varchar(1) NULL,
  ar_gesubic varchar(1) NULL,
  ar_ubicaz varchar(18) NULL,
  ar_codtagl int NULL,
  ar_ultfase int NULL,
  ar_stasche varchar(1) NULL,
  ar_gruppo int NULL,
  ar_sotgru int NULL,
  ar_famprod varchar(6) NULL,
  ar_codcla1 varchar(20) NULL,
  ar_codcla2 varchar(20) NULL,
  ar_codcla3 varchar(20) NULL,
  ar_codcla4 varchar(20) NULL,
  ar_codcla5 varchar(20) NULL,
  ar_codmarc int NULL,
  PRIMARY KEY (codditt, ar_codart)
);
CREATE TABLE tabvett (
  codditt varchar(12) NOT NULL,
  tb_codvett int NOT NULL,
  tb_desvett varchar(30) NULL,
  PRIMARY KEY (codditt, tb_codvett)
);
CREATE TABLE testprb (
  codditt varchar(12) NOT NULL,
  tm_tipork varchar(1) NOT NULL,
  tm_anno int NOT NULL,
  tm_serie varchar(3) NOT NULL,
  tm_numdoc int NOT NULL,
  tm_vettor int NULL,
  tm_idpick int NULL,
  tm_vistato varchar(1) NULL,
  PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc)
);
CREATE TABLE movprb (
  codditt varchar(12) NOT NULL,
  mm_tipork varchar(1) NOT NULL,
  mm_anno int NOT NULL,
  mm_serie varchar(3) NOT NULL,
  mm_numdoc int NOT NULL,
  mm_riga int NOT NULL,
  mm_codart varchar(50) NULL,
  PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);
CREATE TABLE movmagtc (
  codditt varchar(12) NOT NULL,
  mm_tipork varchar(1) NOT NULL,
  mm_anno int NOT NULL,
  mm_serie varchar(3) NOT NULL,
  mm_numdoc int NOT NULL,
  mm_riga int NOT NULL,
  PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);
CREATE TABLE barcode (
  codditt varchar(12) NOT NULL,
  bc_code varchar(50) NOT NULL,
  bc_codart varchar(50) NULL,
  bc_fase int NULL,
  bc_unmis varchar(3) NULL,
  bc_quant decimal(18,6) NULL,
  bc_datins datetime NULL,
  PRIMARY KEY (codditt, bc_code)
);
CREATE TABLE movmatr (
  codditt varchar(12) NOT NULL,
  mma_tipork varchar(1) NOT NULL,
  mma_anno int NOT NULL,
  mma_serie varchar(3) NOT NULL,
  mma_numdoc int NOT NULL,
  mma_riga int NOT NULL,
  mma_matric varchar(30) NOT NULL,
  mma_quant decimal(18,6) NULL,
  PRIMARY KEY (codditt, mma_tipork, mma_anno, mma_serie, mma_numdoc, mma_riga, mma_matric)
);
CREATE TABLE tabpick (
  codditt varchar(12) NOT NULL,
  tb_codpick int NOT NULL,
  tb_despick varchar(30) NULL,
  tb_chiuso varchar(1) NULL,
  tb_opnomest varchar(20) NULL,
  PRIMARY KEY (codditt, tb_codpick)
);
CREATE TABLE testpic (
  codditt varchar(12) NOT NULL,
  tp_idpick int NOT NULL,
  tp_rigapick int NOT NULL,
  tp_tiporkp varchar(1) NULL,
  tp_datpick datetime NULL,
  tp_note varchar(50) NULL,
  PRIMARY KEY (codditt, tp_idpick, tp_rigapick)
);
CREATE TABLE movpic (
  codditt varchar(12) NOT NULL,
  mp_idpick int NOT NULL,
  mp_rigapick int NOT NULL,
  mp_riga int NOT NULL,
  mp_codart varchar(50) NULL,
  mp_quant decimal(18,6) NULL,
  PRIMARY KEY (codditt, mp_idpick, mp_rigapick, mp_riga)
);
CREATE TABLE campi (
  cb_nomtab varchar(30) NOT NULL,
  cb_nomcampo varchar(30) NOT NULL,
  cb_descampo varchar(80) NULL,
  cb_tipocampo int NULL,
  cb_size int NULL,
  PRIMARY KEY (cb_nomtab, cb_nomcampo)
);
CREATE TABLE camplin (
  cb_codling int NOT NULL,
  cb_nomcampo varchar(30) NOT NULL,
  cb_descampo varchar(80) NULL,
  PRIMARY KEY (cb_codling, cb_nomcampo)
);
CREATE TABLE tabcent (
  codditt varchar(12) NOT NULL,
  tb_codcent int NOT NULL,
  tb_codcale int NULL,
  PRIMARY KEY (codditt, tb_codcent)
);
CREATE TABLE calop (
  codditt varchar(12) NOT NULL,
  tb_codcal int NOT NULL,
  tb_anno int NOT NULL,
  tb_calbase varchar(1) NULL,
  tb_calstdcoll int NULL,
  tb_giorno1 varchar(1) NULL,
  tb_giorno2 varchar(1) NULL,
  tb_giorno3 varchar(1) NULL,
  tb_giorno4 varchar(1) NULL,
  tb_giorno5 varchar(1) NULL,
  tb_giorno6 varchar(1) NULL,
  tb_giorno7 varchar(1) NULL,
  PRIMARY KEY (codditt, tb_codcal, tb_anno)
);
CREATE TABLE calend (
  codditt varchar(12) NOT NULL,
  ca_codcal int NOT NULL,
  ca_anno int NOT NULL,
  ca_mese int NOT NULL,
  ca_giorno int NOT NULL,
  ca_tipogio varchar(1) NULL,
  PRIMARY KEY (codditt, ca_codcal, ca_anno, ca_mese, ca_giorno)
);
CREATE TABLE accconf (
  codditt varchar(12) NOT NULL,
  ac_tipork varchar(1) NOT NULL,
  ac_opnome varchar(20) NOT NULL,
  ac_ruolo varchar(20) NOT NULL,
  PRIMARY KEY (codditt, ac_tipork, ac_opnome, ac_ruolo)
);
CREATE TABLE proced (
  pr_testo varchar(255) NULL,
  pr_preload varchar(1) NULL,
  pr_scriptnet varchar(1) NULL
);
CREATE TABLE confproc (
  codditt varchar(12) NOT NULL,
  pr_context varchar(1) NULL,
  pr_testo varchar(255) NULL,
  pr_scriptnet varchar(1) NULL
);
CREATE TABLE testmag (
  codditt varchar(12) NOT NULL,
  tm_tipork varchar(1) NOT NULL,
  tm_anno int NOT NULL,
  tm_serie varchar(3) NOT NULL,
  tm_numdoc int NOT NULL,
  tm_riferim varchar(50) NULL,
  PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc)
);
CREATE TABLE movmag (
  codditt varchar(12) NOT NULL,
  mm_tipork varchar(1) NOT NULL,
  mm_anno int NOT NULL,
  mm_serie varchar(3) NOT NULL,
  mm_numdoc int NOT NULL,
  mm_riga int NOT NULL,
  mm_codart varchar(50) NULL,
  mm_quant decimal(18,6) NULL,
  mm_valore decimal(18,6) NULL,
  PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);
CREATE TABLE keymag (
  codditt varchar(12) NOT NULL,
  km_tipork varchar(1) NOT NULL,
  km_anno int NOT NULL,
  km_serie varchar(3) NOT NULL,
  km_numdoc int NOT NULL,
  km_riga int NOT NULL,
  km_codart varchar(50) NULL,
  km_fase int NULL,
  km_magaz int NULL,
  km_aammgg datetime NULL,
  km_causale int NULL,
  km_conto int NULL,
  km_carscar int NULL
);
CREATE TABLE listsar (
  codditt varchar(12) NOT NULL,
  lsa_codlsar int NOT NULL,
  lsa_codart varchar(50) NOT NULL,
  lsa_fase int NOT NULL,
  PRIMARY KEY (codditt, lsa_codlsar, lsa_codart, lsa_fase)
);
CREATE TABLE listsel (
  codditt varchar(12) NOT NULL,
  lse_codlsel int NOT NULL,
  lse_conto int NOT NULL,
  PRIMARY KEY (codditt, lse_codlsel, lse_conto)
);
CREATE TABLE ttstmatr (
  codditt varchar(12) NOT NULL,
  instid int NOT NULL,
  tt_codart varchar(50) NULL,
  tt_magaz int NULL,
  tt_matric varchar(30) NULL,
  tt_aammgg datetime NULL,
  tt_causale int NULL,
  tt_conto int NULL,
  tt_riferim varchar(50) NULL,
  tt_tipork varchar(1) NULL,
  tt_anno int NULL,
  tt_serie varchar(3) NULL,
  tt_numdoc int NULL,
  tt_riga int NULL,
  tt_quant decimal(18,6) NULL,
  tt_prezzo decimal(18,6) NULL,
  tt_valore decimal(18,6) NULL,
  tt_carscar int NULL,
  tt_qtacar decimal(18,6) NULL,
  tt_valcar decimal(18,6) NULL,
  tt_fase int NULL
);
CREATE TABLE ttstmats (
  codditt varchar(12) NOT NULL,
  instid int NOT NULL,
  tt_codart varchar(50) NOT NULL,
  tt_magaz int NOT NULL,
  tt_matric varchar(30) NOT NULL,
  tt_quant decimal(18,6) NULL,
  tt_valore decimal(18,6) NULL,
  tt_qtacar decimal(18,6) NULL,
  tt_valcar decimal(18,6) NULL,
  tt_fase int NOT NULL,
  PRIMARY KEY (codditt, instid, tt_codart, tt_fase, tt_magaz, tt_matric)
);
