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
  ar_codtlox int NULL,
  ar_sotgru int NULL,
  ar_geslotti varchar(1) NULL,
  ar_gruppo int NULL,
  ar_famprod varchar(6) NULL,
  PRIMARY KEY (codditt, ar_codart)
);
CREATE TABLE listini (
  lc_progr int IDENTITY(1,1) NOT NULL,
  codditt varchar(12) NOT NULL,
  lc_codart varchar(50) NOT NULL,
  lc_codlavo int NOT NULL,
  lc_conto int NOT NULL,
  lc_coddest int NOT NULL,
  lc_codvalu int NOT NULL,
  lc_codtpro int NOT NULL,
  lc_listino int NOT NULL,
  lc_datagg datetime NOT NULL,
  lc_tipo varchar(1) NOT NULL,
  lc_prezzo decimal(18,6) NOT NULL,
  lc_datscad datetime NOT NULL,
  lc_daquant decimal(18,6) NOT NULL,
  lc_aquant decimal(18,6) NOT NULL,
  lc_perqta decimal(18,6) NOT NULL,
  lc_unmis varchar(3) NOT NULL,
  lc_note varchar(255) NULL,
  lc_netto varchar(1) NOT NULL,
  lc_fase int NOT NULL,
  lc_ultagg datetime NULL,
  lc_codcas varchar(10) NOT NULL DEFAULT ' ',
  PRIMARY KEY (lc_progr)
);
CREATE VIEW busvw_listini AS SELECT * FROM listini;
CREATE TABLE sconti (
  codditt varchar(12) NOT NULL,
  so_codart varchar(50) NOT NULL,
  so_fase int NOT NULL,
  so_clscan int NOT NULL,
  so_clscar int NOT NULL,
  so_conto int NOT NULL,
  so_coddest int NOT NULL,
  so_codtpro int NOT NULL,
  so_datagg datetime NOT NULL,
  so_daquant decimal(18,6) NOT NULL,
  so_aquant decimal(18,6) NOT NULL,
  so_datscad datetime NOT NULL,
  so_unmis varchar(3) NOT NULL,
  so_scont1 decimal(18,6) NOT NULL,
  so_scont2 decimal(18,6) NOT NULL,
  so_scont3 decimal(18,6) NOT NULL,
  so_scont4 decimal(18,6) NOT NULL,
  so_scont5 decimal(18,6) NOT NULL,
  so_scont6 decimal(18,6) NOT NULL,
  so_ultagg datetime NULL,
  PRIMARY KEY (codditt, so_codart, so_fase, so_clscan, so_clscar, so_conto, so_coddest, so_codtpro, so_datagg, so_daquant)
);
CREATE TABLE perprov (
  codditt varchar(12) NOT NULL,
  per_codart varchar(50) NOT NULL,
  per_codcage int NOT NULL,
  per_clpran int NOT NULL,
  per_clprar int NOT NULL,
  per_conto int NOT NULL,
  per_coddest int NOT NULL,
  per_codtpro int NOT NULL,
  per_datagg datetime NOT NULL,
  per_datscad datetime NOT NULL,
  per_provv decimal(18,6) NOT NULL,
  per_vprovv decimal(18,6) NOT NULL,
  per_unmis varchar(3) NOT NULL,
  per_ultagg datetime NULL,
  PRIMARY KEY (codditt, per_codart, per_codcage, per_clpran, per_clprar, per_conto, per_coddest, per_codtpro, per_datagg)
);
CREATE TABLE anagra (
  codditt varchar(12) NOT NULL,
  an_conto int NOT NULL,
  an_ultagg datetime NULL,
  an_contfatt int NULL,
  PRIMARY KEY (codditt, an_conto)
);
CREATE TABLE anaditac (
  codditt varchar(12) NOT NULL,
  ac_lotti2 varchar(1) NULL,
  PRIMARY KEY (codditt)
);
CREATE TABLE tabpqua (
  codditt varchar(12) NOT NULL,
  tb_codpqua int NOT NULL,
  PRIMARY KEY (codditt, tb_codpqua)
);
CREATE TABLE tablotx (
  codditt varchar(12) NOT NULL,
  tb_codlotx int NOT NULL,
  tb_ggscad int NULL,
  tb_tipocod1 varchar(1) NULL,
  tb_tipocod2 varchar(1) NULL,
  tb_tipocod3 varchar(1) NULL,
  tb_tipocod4 varchar(1) NULL,
  PRIMARY KEY (codditt, tb_codlotx)
);
CREATE TABLE analotti (
  codditt varchar(12) NOT NULL,
  alo_codart varchar(50) NOT NULL,
  alo_lotto int NOT NULL,
  alo_lottox varchar(50) NULL,
  alo_codlotx int NULL,
  alo_dtprep datetime NULL,
  alo_dtscad datetime NULL,
  alo_nazprov varchar(3) NULL,
  alo_dtcarbus datetime NULL,
  alo_codpqua int NULL,
  PRIMARY KEY (codditt, alo_codart, alo_lotto)
);
CREATE TABLE lotcpro (
  codditt varchar(12) NOT NULL,
  lp_codart varchar(50) NOT NULL,
  lp_fase int NOT NULL,
  lp_magaz int NOT NULL,
  lp_lotto int NOT NULL,
  lp_esist decimal(18,6) NULL,
  PRIMARY KEY (codditt, lp_codart, lp_fase, lp_magaz, lp_lotto)
);
CREATE TABLE tabstab (
  codditt varchar(12) NOT NULL,
  tb_codstab int NOT NULL,
  tb_seriedef varchar(3) NULL,
  PRIMARY KEY (codditt, tb_codstab)
);
CREATE TABLE reoffconf (
  codditt varchar(12) NOT NULL,
  rc_codstab int NOT NULL,
  PRIMARY KEY (codditt, rc_codstab)
);
CREATE TABLE repcrkconf (
  codditt varchar(12) NOT NULL,
  rc_codrepc int NOT NULL,
  rc_serie varchar(3) NOT NULL,
  PRIMARY KEY (codditt, rc_codrepc, rc_serie)
);
CREATE TABLE tabrepc (
  codditt varchar(12) NOT NULL,
  tb_codrepc int NOT NULL,
  tb_codrere int NULL,
  PRIMARY KEY (codditt, tb_codrepc)
);
CREATE TABLE tabrere (
  codditt varchar(12) NOT NULL,
  tb_codrere int NOT NULL,
  tb_codstab int NULL,
  PRIMARY KEY (codditt, tb_codrere)
);
CREATE TABLE tabrett (
  codditt varchar(12) NOT NULL,
  tb_codrett int NOT NULL,
  tb_tipo varchar(1) NULL,
  tb_sologpv varchar(1) NULL,
  tb_dtscad datetime NULL,
  PRIMARY KEY (codditt, tb_codrett)
);
CREATE TABLE refites (
  codditt varchar(12) NOT NULL,
  ret_codtes int NOT NULL,
  ret_codrett int NULL,
  ret_conto int NULL,
  ret_coddest int NULL,
  ret_codcage int NULL,
  ret_dtiniz datetime NULL,
  ret_dtscad datetime NULL,
  PRIMARY KEY (codditt, ret_codtes)
);
CREATE TABLE listsar (
  codditt varchar(12) NOT NULL,
  lsa_codlsar int NOT NULL,
  lsa_codart varchar(50) NOT NULL,
  PRIMARY KEY (codditt, lsa_codlsar, lsa_codart)
);
CREATE TABLE tabrepr (
  codditt varchar(12) NOT NULL,
  tb_codrepr int NOT NULL,
  tb_codart varchar(50) NULL,
  tb_codlsar int NULL,
  tb_gruppo int NULL,
  tb_sotgru int NULL,
  tb_codcfam varchar(6) NULL,
  tb_codrere int NULL,
  tb_npromo int NULL,
  tb_datini datetime NULL,
  tb_datfin datetime NULL,
  tb_orini decimal(18,2) NULL,
  tb_orfin decimal(18,2) NULL,
  tb_fllun varchar(1) NULL,
  tb_flmar varchar(1) NULL,
  tb_flmer varchar(1) NULL,
  tb_flgio varchar(1) NULL,
  tb_flven varchar(1) NULL,
  tb_flsab varchar(1) NULL,
  tb_fldom varchar(1) NULL,
  PRIMARY KEY (codditt, tb_codrepr)
);
CREATE TABLE relinkpt (
  codditt varchar(12) NOT NULL,
  rel_codrett int NOT NULL,
  rel_codrepr int NOT NULL,
  rel_prior int NULL,
  rel_abilitato varchar(1) NULL,
  PRIMARY KEY (codditt, rel_codrett, rel_codrepr)
);
CREATE TABLE rereprom (
  codditt varchar(12) NOT NULL,
  rp_codrepr int NOT NULL,
  rp_codrere int NOT NULL,
  rp_codstab int NOT NULL,
  PRIMARY KEY (codditt, rp_codrepr, rp_codrere, rp_codstab)
);
CREATE TABLE relinkpc (
  codditt varchar(12) NOT NULL,
  rel_codrepr int NOT NULL,
  rel_progr int NOT NULL,
  rel_conto int NULL,
  rel_datini datetime NULL,
  rel_datfin datetime NULL,
  PRIMARY KEY (codditt, rel_codrepr, rel_progr)
);
CREATE TABLE tabanaz (
  codditt varchar(12) NOT NULL,
  PRIMARY KEY (codditt)
);
CREATE TABLE organig (
  codditt varchar(12) NOT NULL,
  og_progr int NOT NULL,
  og_contatto int NOT NULL DEFAULT 0,
  og_codlead int NOT NULL DEFAULT 0,
  og_conto int NOT NULL DEFAULT 0,
  og_descont varchar(50) NULL,
  og_descont2 varchar(50) NULL,
  og_titolo varchar(20) NULL,
  og_indir varchar(50) NULL,
  og_cap varchar(9) NULL,
  og_citta varchar(50) NULL,
  og_prov varchar(2) NULL,
  og_stato varchar(3) NULL,
  og_datnasc datetime NULL,
  og_sesso varchar(1) NULL,
  og_coperat varchar(20) NULL,
  og_fbuser varchar(50) NULL,
  og_fbpwd varchar(50) NULL,
  og_twitteruser varchar(50) NULL,
  og_twitterpwd varchar(50) NULL,
  og_skypeuser varchar(50) NULL,
  og_skypepwd varchar(50) NULL,
  og_telefpers varchar(20) NULL,
  og_faxpers varchar(20) NULL,
  og_emailpers varchar(100) NULL,
  og_cellpers varchar(20) NULL,
  og_codstco int NOT NULL DEFAULT 0,
  og_referente int NOT NULL DEFAULT 0,
  og_email varchar(100) NULL,
  og_nomeserv varchar(100) NULL,
  og_portaserv int NOT NULL DEFAULT 0,
  og_securec varchar(1) NULL,
  og_nomeservu varchar(100) NULL,
  og_portaservu int NOT NULL DEFAULT 0,
  og_securecu varchar(1) NULL,
  og_exchuser varchar(100) NULL,
  og_pwdmail varchar(100) NULL,
  og_exchuseru varchar(100) NULL,
  og_pwdmailu varchar(100) NULL,
  og_authsecure varchar(1) NULL,
  og_useimap varchar(1) NULL,
  og_configu varchar(1) NULL,
  og_ultaggmail datetime NULL,
  og_firmamail varchar(255) NULL,
  PRIMARY KEY (codditt, og_progr)
);
CREATE TABLE contatti (
  co_progr int NOT NULL,
  co_descont varchar(50) NULL,
  co_descont2 varchar(50) NULL,
  co_titolo varchar(20) NULL,
  co_indir varchar(50) NULL,
  co_cap varchar(9) NULL,
  co_citta varchar(50) NULL,
  co_prov varchar(2) NULL,
  co_stato varchar(3) NULL,
  co_datnasc datetime NULL,
  co_sesso varchar(1) NULL,
  co_coperat varchar(20) NULL,
  co_fbuser varchar(50) NULL,
  co_fbpwd varchar(50) NULL,
  co_twitteruser varchar(50) NULL,
  co_twitterpwd varchar(50) NULL,
  co_skypeuser varchar(50) NULL,
  co_skypepwd varchar(50) NULL,
  co_telefpers varchar(20) NULL,
  co_faxpers varchar(20) NULL,
  co_emailpers varchar(100) NULL,
  co_cellpers varchar(20) NULL,
  co_codstco int NOT NULL DEFAULT 0,
  co_referente int NOT NULL DEFAULT 0,
  PRIMARY KEY (co_progr)
);
CREATE TABLE emailconf (
  em_user varchar(20) NOT NULL,
  em_email varchar(100) NOT NULL,
  em_exchuser varchar(100) NULL,
  em_pwdmail varchar(100) NULL,
  em_authsecure varchar(1) NULL,
  em_useimap varchar(1) NULL,
  em_nomeserv varchar(100) NULL,
  em_portaserv int NULL,
  em_securec varchar(1) NULL,
  em_configu varchar(1) NULL,
  em_nomeservu varchar(100) NULL,
  em_portaservu int NULL,
  em_securecu varchar(1) NULL,
  em_exchuseru varchar(100) NULL,
  em_pwdmailu varchar(100) NULL,
  em_ultaggmail datetime NULL,
  em_firmamail varchar(255) NULL,
  PRIMARY KEY (em_user, em_email)
);
CREATE TABLE tabtaco (
  codditt varchar(12) NOT NULL,
  tb_codtaco int NOT NULL,
  tb_deftel varchar(1) NULL,
  tb_defmail varchar(1) NULL,
  PRIMARY KEY (codditt, tb_codtaco)
);
CREATE TABLE cract (
  codditt varchar(12) NOT NULL,
  ca_codcrac int NOT NULL,
  ca_opnome varchar(20) NULL,
  ca_dataes datetime NULL,
  ca_oraes decimal(6,2) NULL,
  PRIMARY KEY (ca_codcrac)
);
CREATE TABLE cractopp (
  cap_codcrac int NOT NULL,
  cap_opcrmincpr varchar(20) NOT NULL,
  cap_status varchar(1) NULL,
  cap_dataes datetime NULL,
  cap_oraes decimal(6,2) NULL,
  PRIMARY KEY (cap_codcrac, cap_opcrmincpr)
);
CREATE TABLE leads (
  codditt varchar(12) NOT NULL,
  le_codlead int NOT NULL,
  le_descr1 varchar(50) NULL,
  le_ultagg datetime NULL,
  le_privacy varchar(1) NULL,
  PRIMARY KEY (codditt, le_codlead)
);
CREATE TABLE acclead (
  codditt varchar(12) NOT NULL,
  opcr_codlead int NOT NULL,
  opcr_opnome varchar(20) NOT NULL,
  PRIMARY KEY (codditt, opcr_codlead, opcr_opnome)
);
CREATE TABLE operat (
  opnome varchar(20) NOT NULL,
  opsutipouser varchar(1) NULL,
  PRIMARY KEY (opnome)
);
CREATE TABLE surelaz (
  sur_relid int NOT NULL,
  sur_opnome varchar(20) NOT NULL,
  sur_opnome2 varchar(20) NOT NULL,
  sur_attiva varchar(1) NOT NULL DEFAULT 'S',
  PRIMARY KEY (sur_relid)
);
