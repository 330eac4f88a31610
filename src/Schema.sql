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
