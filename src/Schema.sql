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
  PRIMARY KEY (codditt, ar_codart)
);
CREATE TABLE prinot (
  codditt varchar(12) NOT NULL,
  pn_datreg datetime NOT NULL,
  pn_numreg int NOT NULL,
  pn_integr varchar(1) NOT NULL,
  pn_conto int NULL,
  pn_scadenz varchar(1) NULL,
  pn_annpar int NULL,
  pn_alfpar varchar(3) NULL,
  pn_numpar int NULL,
  pn_causale int NULL,
  pn_datdoc datetime NULL,
  pn_alfdoc varchar(3) NULL,
  pn_numdoc int NULL,
  pn_tmtipork varchar(1) NULL,
  pn_tmanno int NULL,
  pn_tmserie varchar(3) NULL,
  pn_tmnumdoc int NULL,
  pn_tmtipreg varchar(1) NULL,
  pn_fllg varchar(1) NULL,
  pn_dianno int NULL,
  pn_dinumero int NULL
);
CREATE TABLE scaden (
  codditt varchar(12) NOT NULL,
  sc_conto int NOT NULL,
  sc_annpar int NOT NULL,
  sc_alfpar varchar(3) NOT NULL,
  sc_numpar int NOT NULL,
  sc_integr varchar(1) NOT NULL,
  sc_numrata int NOT NULL,
  sc_causale int NULL,
  sc_datreg datetime NULL,
  sc_numreg int NULL,
  sc_flsaldato varchar(1) NULL,
  sc_dtsaldato datetime NULL,
  sc_rgsaldato int NULL,
  sc_importo decimal(18,4) NULL,
  sc_importoda decimal(18,4) NULL,
  sc_impval decimal(18,4) NULL,
  sc_impvalda decimal(18,4) NULL,
  sc_controp int NULL,
  sc_anneff int NULL,
  sc_numeff int NULL,
  sc_numratarif int NULL,
  sc_insolu varchar(1) NULL,
  sc_darave varchar(1) NULL,
  sc_fldis varchar(1) NULL,
  sc_opdist varchar(20) NULL,
  sc_dtdist datetime NULL,
  sc_anndist int NULL,
  sc_numdist int NULL,
  sc_datdoc datetime NULL,
  sc_alfdoc varchar(3) NULL,
  sc_numdoc int NULL,
  sc_tippaga int NULL,
  sc_codincdiff int NULL,
  sc_datsca datetime NULL,
  sc_abi int NULL,
  sc_cab int NULL,
  sc_banc1 varchar(50) NULL,
  sc_banc2 varchar(50) NULL,
  sc_numcc varchar(20) NULL,
  sc_cin varchar(1) NULL,
  sc_prefiban varchar(4) NULL,
  sc_swift varchar(11) NULL,
  sc_iban varchar(34) NULL,
  sc_coddest int NULL,
  sc_codbanc int NULL,
  sc_descr varchar(50) NULL,
  PRIMARY KEY (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_integr, sc_numrata)
);
CREATE TABLE tabpecg (
  codditt varchar(12) NOT NULL,
  tb_codpecg int NOT NULL,
  tb_contreff int NULL,
  tb_coneff int NULL,
  tb_conclabpd int NULL,
  tb_conclrb int NULL,
  tb_caupref int NULL,
  PRIMARY KEY (codditt, tb_codpecg)
);
CREATE TABLE tabcauc (
  tb_codcauc int NOT NULL,
  tb_tipmov varchar(1) NULL,
  PRIMARY KEY (tb_codcauc)
);
CREATE TABLE tabcove (
  codditt varchar(12) NOT NULL,
  tb_codcove int NOT NULL,
  tb_concova int NULL,
  PRIMARY KEY (codditt, tb_codcove)
);
CREATE TABLE liqiva (
  codditt varchar(12) NOT NULL,
  li_datini datetime NOT NULL,
  li_datfin datetime NOT NULL,
  li_flvalida varchar(1) NULL,
  PRIMARY KEY (codditt, li_datini)
);
CREATE TABLE dicint (
  codditt varchar(12) NOT NULL,
  di_tipo varchar(1) NOT NULL,
  di_anno int NOT NULL,
  di_numero int NOT NULL,
  di_flchiusa varchar(1) NULL,
  PRIMARY KEY (codditt, di_tipo, di_anno, di_numero)
);
CREATE TABLE moviva (
  codditt varchar(12) NOT NULL,
  mi_datreg datetime NOT NULL,
  mi_numreg int NOT NULL,
  mi_integr varchar(1) NOT NULL,
  mi_prodef varchar(1) NULL
);
CREATE TABLE princomp (
  codditt varchar(12) NOT NULL,
  pnc_datreg datetime NOT NULL,
  pnc_numreg int NOT NULL
);
CREATE TABLE pnnote (
  codditt varchar(12) NOT NULL,
  py_datreg datetime NOT NULL,
  py_numreg int NOT NULL
);
CREATE TABLE priana (
  codditt varchar(12) NOT NULL,
  pa_datreg datetime NOT NULL,
  pa_numreg int NOT NULL,
  pa_integr varchar(1) NULL,
  pa_pmtaskid int NULL
);
CREATE TABLE priana2 (
  codditt varchar(12) NOT NULL,
  pa2_progr int NOT NULL,
  pa2_datreg datetime NULL,
  pa2_numreg int NULL,
  pa2_mmtipork varchar(1) NULL,
  pa2_mmanno int NULL,
  pa2_mmserie varchar(3) NULL,
  pa2_mmnumdoc int NULL,
  pa2_idwbs int NULL
);
CREATE TABLE pria2comp (
  codditt varchar(12) NOT NULL,
  pac_progr int NOT NULL
);
CREATE TABLE tabanaz (
  codditt varchar(12) NOT NULL,
  tb_dtulaca datetime NULL,
  PRIMARY KEY (codditt)
);
CREATE TABLE ritenut (
  codditt varchar(12) NOT NULL,
  rt_datreg datetime NOT NULL,
  rt_numreg int NOT NULL
);
CREATE TABLE pagcomp (
  codditt varchar(12) NOT NULL,
  rtp_datreg datetime NOT NULL,
  rtp_numreg int NOT NULL
);
CREATE TABLE movcesp (
  codditt varchar(12) NOT NULL,
  me_datregpn datetime NULL,
  me_numregpn int NULL
);
CREATE TABLE prfatt (
  codditt varchar(12) NOT NULL,
  rx_datreg datetime NOT NULL,
  rx_numreg int NOT NULL
);
CREATE TABLE princpag (
  codditt varchar(12) NOT NULL,
  rxp_datreg datetime NOT NULL,
  rxp_numreg int NOT NULL
);
CREATE TABLE movusat (
  codditt varchar(12) NOT NULL,
  mu_datregr datetime NULL,
  mu_numregr int NULL
);
CREATE TABLE testmag (
  codditt varchar(12) NOT NULL,
  tm_tipork varchar(1) NOT NULL,
  tm_anno int NOT NULL,
  tm_serie varchar(3) NOT NULL,
  tm_numdoc int NOT NULL,
  tm_flcont varchar(1) NULL,
  tm_datregef datetime NULL,
  tm_numregef int NULL,
  tm_datregin datetime NULL,
  tm_numrgin int NULL,
  tm_datregom datetime NULL,
  tm_numregom int NULL,
  PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc)
);
CREATE TABLE testpar (
  codditt varchar(12) NOT NULL,
  tm_tipork varchar(1) NOT NULL,
  tm_anno int NOT NULL,
  tm_serie varchar(3) NOT NULL,
  tm_numdoc int NOT NULL,
  tm_flcont varchar(1) NULL,
  tm_datregef datetime NULL,
  tm_numregef int NULL,
  tm_datregin datetime NULL,
  tm_numrgin int NULL,
  PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc)
);
CREATE TABLE movmag (
  codditt varchar(12) NOT NULL,
  mm_tipork varchar(1) NOT NULL,
  mm_anno int NOT NULL,
  mm_serie varchar(3) NOT NULL,
  mm_numdoc int NOT NULL,
  mm_riga int NOT NULL,
  mm_descr varchar(40) NULL,
  mm_ump varchar(3) NULL,
  mm_quant decimal(18,6) NULL,
  mm_valore decimal(18,4) NULL,
  PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);
CREATE TABLE anagra (
  codditt varchar(12) NOT NULL,
  an_conto int NOT NULL,
  an_tipo varchar(1) NULL,
  an_stato varchar(3) NULL,
  PRIMARY KEY (codditt, an_conto)
);
CREATE TABLE tabstat (
  tb_codstat varchar(3) NOT NULL,
  tb_cod770 int NULL,
  PRIMARY KEY (tb_codstat)
);
CREATE TABLE tabbanc (
  codditt varchar(12) NOT NULL,
  tb_codbanc int NOT NULL,
  tb_conbanc int NULL,
  PRIMARY KEY (codditt, tb_codbanc)
);
CREATE TABLE condban (
  codditt varchar(12) NOT NULL,
  cb_codbanc int NOT NULL,
  cb_causale int NOT NULL,
  cb_avaind varchar(1) NULL,
  cb_ggvalu int NULL,
  cb_valfiss varchar(1) NULL,
  PRIMARY KEY (codditt, cb_codbanc, cb_causale)
);
CREATE TABLE abicab (
  abcabi int NOT NULL,
  abccab int NOT NULL,
  AbcSwift varchar(11) NULL,
  PRIMARY KEY (abcabi, abccab)
);
CREATE TABLE abi (
  AbiAbi int NOT NULL,
  AbiCodalf varchar(11) NULL,
  PRIMARY KEY (AbiAbi)
);
CREATE TABLE clitipb (
  codditt varchar(12) NOT NULL,
  ctp_conto int NOT NULL,
  ctp_codtpbf int NOT NULL,
  ctp_codpaga int NULL,
  PRIMARY KEY (codditt, ctp_conto, ctp_codtpbf)
);
