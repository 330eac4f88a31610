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
  ar_perqta decimal(18,6) NOT NULL DEFAULT 1,
  ar_gesvar varchar(1) NOT NULL DEFAULT 'N',
  ar_prevar varchar(1) NOT NULL DEFAULT 'S',
  ar_codroot varchar(50) NOT NULL DEFAULT ' ',
  ar_codvar1 varchar(20) NOT NULL DEFAULT ' ',
  PRIMARY KEY (codditt, ar_codart)
);
CREATE TABLE listini (
  codditt varchar(12) NOT NULL,
  lc_progr int NOT NULL,
  lc_codart varchar(50) NOT NULL,
  lc_conto int NOT NULL DEFAULT 0,
  lc_coddest int NOT NULL DEFAULT 0,
  lc_listino int NOT NULL DEFAULT 0,
  lc_codvalu int NOT NULL DEFAULT 0,
  lc_codtpro int NOT NULL DEFAULT 0,
  lc_fase int NOT NULL DEFAULT 0,
  lc_codlavo int NOT NULL DEFAULT 0,
  lc_codcas varchar(1) NOT NULL DEFAULT ' ',
  lc_datagg datetime NOT NULL DEFAULT '1900-01-01T00:00:00',
  lc_datscad datetime NOT NULL DEFAULT '2099-12-31T00:00:00',
  lc_daquant decimal(18,6) NOT NULL DEFAULT 0,
  lc_aquant decimal(18,6) NOT NULL DEFAULT 9999999999,
  lc_prezzo decimal(18,6) NOT NULL DEFAULT 0,
  lc_perqta decimal(18,6) NOT NULL DEFAULT 1,
  lc_unmis varchar(3) NOT NULL DEFAULT ' ',
  lc_netto varchar(1) NOT NULL DEFAULT 'N',
  lc_tipo varchar(1) NOT NULL DEFAULT ' ',
  lc_note varchar(255) NULL,
  lc_ultagg datetime NULL,
  PRIMARY KEY (codditt, lc_progr)
);
CREATE TABLE listsar (
  codditt varchar(12) NOT NULL,
  lsa_codart varchar(50) NOT NULL,
  PRIMARY KEY (codditt, lsa_codart)
);
CREATE TABLE cambi (
  ca_codvalu int NOT NULL,
  ca_data datetime NOT NULL,
  ca_cambio decimal(18,6) NOT NULL,
  PRIMARY KEY (ca_codvalu, ca_data)
);
CREATE TABLE artprox (
  codditt varchar(12) NOT NULL,
  apx_codart varchar(50) NOT NULL,
  apx_fase int NOT NULL DEFAULT 0,
  apx_ultcos decimal(18,6) NOT NULL DEFAULT 0,
  apx_peucos decimal(18,6) NOT NULL DEFAULT 0,
  apx_qtalif decimal(18,6) NOT NULL DEFAULT 0,
  apx_vqtalif decimal(18,6) NOT NULL DEFAULT 0,
  apx_giaini decimal(18,6) NOT NULL DEFAULT 0,
  apx_vgiaini decimal(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, apx_codart, apx_fase)
);
CREATE TABLE artpro (
  codditt varchar(12) NOT NULL,
  ap_codart varchar(50) NOT NULL,
  ap_magaz int NOT NULL,
  ap_fase int NOT NULL DEFAULT 0,
  ap_esist decimal(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, ap_codart, ap_magaz, ap_fase)
);
CREATE TABLE artdef (
  codditt varchar(12) NOT NULL,
  ad_codart varchar(50) NOT NULL,
  ad_magaz int NOT NULL,
  ad_fase int NOT NULL DEFAULT 0,
  ad_esist decimal(18,6) NOT NULL DEFAULT 0,
  ad_valesi decimal(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, ad_codart, ad_magaz, ad_fase)
);
CREATE TABLE artdefx (
  codditt varchar(12) NOT NULL,
  adx_codart varchar(50) NOT NULL,
  adx_fase int NOT NULL DEFAULT 0,
  adx_esist decimal(18,6) NOT NULL DEFAULT 0,
  adx_valesi decimal(18,6) NOT NULL DEFAULT 0,
  adx_lesist decimal(18,6) NOT NULL DEFAULT 0,
  adx_lvalesi decimal(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, adx_codart, adx_fase)
);
CREATE TABLE tabanaz (
  codditt varchar(12) NOT NULL,
  tb_dtulap datetime NULL,
  PRIMARY KEY (codditt)
);
CREATE TABLE tabcaum (
  tb_codcaum int NOT NULL,
  tb_valoriz int NOT NULL DEFAULT 0,
  tb_vvaloriz int NOT NULL DEFAULT 0,
  PRIMARY KEY (tb_codcaum)
);
CREATE TABLE testmag (
  codditt varchar(12) NOT NULL,
  tm_tipork varchar(1) NOT NULL,
  tm_anno int NOT NULL,
  tm_serie varchar(3) NOT NULL,
  tm_numdoc int NOT NULL,
  tm_tipobf int NOT NULL DEFAULT 0,
  tm_scont1 decimal(18,6) NOT NULL DEFAULT 0,
  tm_scont2 decimal(18,6) NOT NULL DEFAULT 0,
  tm_scopag decimal(18,6) NOT NULL DEFAULT 0,
  tm_cambio decimal(18,6) NOT NULL DEFAULT 0,
  tm_scorpo varchar(1) NOT NULL DEFAULT 'N',
  tm_valuta int NOT NULL DEFAULT 0,
  tm_totcoll decimal(18,6) NOT NULL DEFAULT 0,
  tm_speacc decimal(18,6) NOT NULL DEFAULT 0,
  tm_speimb decimal(18,6) NOT NULL DEFAULT 0,
  tm_speinc decimal(18,6) NOT NULL DEFAULT 0,
  tm_pagato decimal(18,6) NOT NULL DEFAULT 0,
  tm_abbuono decimal(18,6) NOT NULL DEFAULT 0,
  tm_totomag decimal(18,6) NOT NULL DEFAULT 0,
  tm_speaccv decimal(18,6) NOT NULL DEFAULT 0,
  tm_speimbv decimal(18,6) NOT NULL DEFAULT 0,
  tm_speincv decimal(18,6) NOT NULL DEFAULT 0,
  tm_pagatov decimal(18,6) NOT NULL DEFAULT 0,
  tm_abbuonov decimal(18,6) NOT NULL DEFAULT 0,
  tm_totomagv decimal(18,6) NOT NULL DEFAULT 0,
  tm_impprov decimal(18,6) NOT NULL DEFAULT 0,
  tm_totprov decimal(18,6) NOT NULL DEFAULT 0,
  tm_totprov2 decimal(18,6) NOT NULL DEFAULT 0,
  tm_peso decimal(18,6) NOT NULL DEFAULT 0,
  tm_pesonetto decimal(18,6) NOT NULL DEFAULT 0,
  tm_flspinc varchar(1) NOT NULL DEFAULT 'N',
  tm_flbolli varchar(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc)
);
CREATE TABLE movmag (
  codditt varchar(12) NOT NULL,
  mm_tipork varchar(1) NOT NULL,
  mm_anno int NOT NULL,
  mm_serie varchar(3) NOT NULL,
  mm_numdoc int NOT NULL,
  mm_riga int NOT NULL,
  mm_codart varchar(50) NOT NULL DEFAULT ' ',
  mm_descr varchar(40) NOT NULL DEFAULT ' ',
  mm_quant decimal(18,6) NOT NULL DEFAULT 0,
  mm_colli decimal(18,6) NOT NULL DEFAULT 0,
  mm_perqta decimal(18,6) NOT NULL DEFAULT 1,
  mm_prezzo decimal(18,6) NOT NULL DEFAULT 0,
  mm_preziva decimal(18,6) NOT NULL DEFAULT 0,
  mm_prezvalc decimal(18,6) NOT NULL DEFAULT 0,
  mm_valore decimal(18,6) NOT NULL DEFAULT 0,
  mm_numpex decimal(18,6) NOT NULL DEFAULT 0,
  mm_numpac decimal(18,6) NOT NULL DEFAULT 0,
  mm_scont1 decimal(18,6) NOT NULL DEFAULT 0,
  mm_scont2 decimal(18,6) NOT NULL DEFAULT 0,
  mm_scont3 decimal(18,6) NOT NULL DEFAULT 0,
  mm_scont4 decimal(18,6) NOT NULL DEFAULT 0,
  mm_scont5 decimal(18,6) NOT NULL DEFAULT 0,
  mm_scont6 decimal(18,6) NOT NULL DEFAULT 0,
  mm_scontp decimal(18,6) NOT NULL DEFAULT 0,
  mm_scontv decimal(18,6) NOT NULL DEFAULT 0,
  mm_codiva int NOT NULL DEFAULT 0,
  mm_controp int NOT NULL DEFAULT 0,
  mm_stasino varchar(1) NOT NULL DEFAULT 'S',
  mm_vprovv decimal(18,6) NOT NULL DEFAULT 0,
  mm_vprovv2 decimal(18,6) NOT NULL DEFAULT 0,
  mm_acnum varchar(1) NOT NULL DEFAULT ' ',
  mm_umprz varchar(1) NOT NULL DEFAULT ' ',
  mm_flkit varchar(1) NOT NULL DEFAULT ' ',
  PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);
CREATE TABLE keymag (
  codditt varchar(12) NOT NULL,
  km_tipork varchar(1) NOT NULL,
  km_anno int NOT NULL,
  km_serie varchar(3) NOT NULL,
  km_numdoc int NOT NULL,
  km_riga int NOT NULL,
  km_codart varchar(50) NOT NULL,
  km_fase int NOT NULL DEFAULT 0,
  km_magaz int NOT NULL,
  km_aammgg datetime NOT NULL,
  km_causale int NOT NULL,
  km_carscar int NOT NULL,
  PRIMARY KEY (codditt, km_tipork, km_anno, km_serie, km_numdoc, km_riga)
);
CREATE TABLE tabtpbf (
  codditt varchar(12) NOT NULL,
  tb_codtpbf int NOT NULL,
  PRIMARY KEY (codditt, tb_codtpbf)
);
CREATE TABLE spetrasp (
  codditt varchar(12) NOT NULL,
  st_codvett int NOT NULL,
  st_codport varchar(1) NOT NULL,
  st_riga int NOT NULL,
  st_importo decimal(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, st_codvett, st_codport, st_riga)
);
CREATE TABLE anagra (
  codditt varchar(12) NOT NULL,
  an_conto int NOT NULL,
  an_contfatt int NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, an_conto)
);
CREATE TABLE sconti (
  codditt varchar(12) NOT NULL,
  so_codart varchar(50) NOT NULL DEFAULT ' ',
  so_conto int NOT NULL DEFAULT 0,
  so_coddest int NOT NULL DEFAULT 0,
  so_clscar int NOT NULL DEFAULT 0,
  so_clscan int NOT NULL DEFAULT 0,
  so_codtpro int NOT NULL DEFAULT 0,
  so_datagg datetime NOT NULL DEFAULT '1900-01-01T00:00:00',
  so_datscad datetime NOT NULL DEFAULT '2099-12-31T00:00:00',
  so_daquant decimal(18,6) NOT NULL DEFAULT 0,
  so_aquant decimal(18,6) NOT NULL DEFAULT 9999999999,
  so_scont1 decimal(18,6) NOT NULL DEFAULT 0,
  so_scont2 decimal(18,6) NOT NULL DEFAULT 0,
  so_scont3 decimal(18,6) NOT NULL DEFAULT 0,
  so_scont4 decimal(18,6) NOT NULL DEFAULT 0,
  so_scont5 decimal(18,6) NOT NULL DEFAULT 0,
  so_scont6 decimal(18,6) NOT NULL DEFAULT 0,
  so_unmis varchar(3) NOT NULL DEFAULT ' ',
  PRIMARY KEY (codditt, so_codart, so_conto, so_coddest, so_clscar, so_clscan, so_codtpro, so_datagg, so_daquant)
);
CREATE TABLE tabcage (
  codditt varchar(12) NOT NULL,
  tb_codcage int NOT NULL,
  tb_tiptab varchar(1) NOT NULL DEFAULT 'S',
  tb_agetipodir int NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tb_codcage)
);
CREATE TABLE perprov (
  codditt varchar(12) NOT NULL,
  per_codcage int NOT NULL DEFAULT 0,
  per_codart varchar(50) NOT NULL DEFAULT ' ',
  per_conto int NOT NULL DEFAULT 0,
  per_coddest int NOT NULL DEFAULT 0,
  per_clprar int NOT NULL DEFAULT 0,
  per_clpran int NOT NULL DEFAULT 0,
  per_codtpro int NOT NULL DEFAULT 0,
  per_datagg datetime NOT NULL DEFAULT '1900-01-01T00:00:00',
  per_datscad datetime NOT NULL DEFAULT '2099-12-31T00:00:00',
  per_provv decimal(18,6) NOT NULL DEFAULT 0,
  per_vprovv decimal(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, per_codcage, per_codart, per_conto, per_coddest, per_clprar, per_clpran, per_codtpro, per_datagg)
);
CREATE TABLE tabscpr (
  codditt varchar(12) NOT NULL,
  tb_codscpr int NOT NULL,
  tb_lisscpr int NOT NULL DEFAULT 0,
  tb_dasco_1 decimal(18,6) NOT NULL DEFAULT 0, tb_asco_1 decimal(18,6) NOT NULL DEFAULT 0, tb_pprov_1 decimal(18,6) NOT NULL DEFAULT 0, tb_pripa_1 decimal(18,6) NOT NULL DEFAULT 0,
  tb_dasco_2 decimal(18,6) NOT NULL DEFAULT 0, tb_asco_2 decimal(18,6) NOT NULL DEFAULT 0, tb_pprov_2 decimal(18,6) NOT NULL DEFAULT 0, tb_pripa_2 decimal(18,6) NOT NULL DEFAULT 0,
  tb_dasco_3 decimal(18,6) NOT NULL DEFAULT 0, tb_asco_3 decimal(18,6) NOT NULL DEFAULT 0, tb_pprov_3 decimal(18,6) NOT NULL DEFAULT 0, tb_pripa_3 decimal(18,6) NOT NULL DEFAULT 0,
  tb_dasco_4 decimal(18,6) NOT NULL DEFAULT 0, tb_asco_4 decimal(18,6) NOT NULL DEFAULT 0, tb_pprov_4 decimal(18,6) NOT NULL DEFAULT 0, tb_pripa_4 decimal(18,6) NOT NULL DEFAULT 0,
  tb_dasco_5 decimal(18,6) NOT NULL DEFAULT 0, tb_asco_5 decimal(18,6) NOT NULL DEFAULT 0, tb_pprov_5 decimal(18,6) NOT NULL DEFAULT 0, tb_pripa_5 decimal(18,6) NOT NULL DEFAULT 0,
  tb_dasco_6 decimal(18,6) NOT NULL DEFAULT 0, tb_asco_6 decimal(18,6) NOT NULL DEFAULT 0, tb_pprov_6 decimal(18,6) NOT NULL DEFAULT 0, tb_pripa_6 decimal(18,6) NOT NULL DEFAULT 0,
  tb_dasco_7 decimal(18,6) NOT NULL DEFAULT 0, tb_asco_7 decimal(18,6) NOT NULL DEFAULT 0, tb_pprov_7 decimal(18,6) NOT NULL DEFAULT 0, tb_pripa_7 decimal(18,6) NOT NULL DEFAULT 0,
  tb_dasco_8 decimal(18,6) NOT NULL DEFAULT 0, tb_asco_8 decimal(18,6) NOT NULL DEFAULT 0, tb_pprov_8 decimal(18,6) NOT NULL DEFAULT 0, tb_pripa_8 decimal(18,6) NOT NULL DEFAULT 0,
  tb_dasco_9 decimal(18,6) NOT NULL DEFAULT 0, tb_asco_9 decimal(18,6) NOT NULL DEFAULT 0, tb_pprov_9 decimal(18,6) NOT NULL DEFAULT 0, tb_pripa_9 decimal(18,6) NOT NULL DEFAULT 0,
  tb_dasco_10 decimal(18,6) NOT NULL DEFAULT 0, tb_asco_10 decimal(18,6) NOT NULL DEFAULT 0, tb_pprov_10 decimal(18,6) NOT NULL DEFAULT 0, tb_pripa_10 decimal(18,6) NOT NULL DEFAULT 0,
  tb_dasco_11 decimal(18,6) NOT NULL DEFAULT 0, tb_asco_11 decimal(18,6) NOT NULL DEFAULT 0, tb_pprov_11 decimal(18,6) NOT NULL DEFAULT 0, tb_pripa_11 decimal(18,6) NOT NULL DEFAULT 0,
  tb_dasco_12 decimal(18,6) NOT NULL DEFAULT 0, tb_asco_12 decimal(18,6) NOT NULL DEFAULT 0, tb_pprov_12 decimal(18,6) NOT NULL DEFAULT 0, tb_pripa_12 decimal(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tb_codscpr)
);
