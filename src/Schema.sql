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
  ar_codtagl int NULL,
  ar_ultfase int NULL,
  ar_gescomm varchar(1) NULL,
  ar_codalt varchar(50) NULL,
  ar_desint varchar(40) NULL,
  ar_tipo varchar(1) NULL,
  ar_forn int NULL,
  ar_forn2 int NULL,
  ar_codiva int NULL,
  ar_controp int NULL,
  ar_catlifo int NULL,
  ar_claprov int NULL,
  ar_clascon int NULL,
  ar_ubicaz varchar(18) NULL,
  ar_scomin decimal(18,6) NULL,
  ar_scomax decimal(18,6) NULL,
  ar_minord decimal(18,6) NULL,
  ar_ggrior int NULL,
  ar_sostit varchar(50) NULL,
  ar_controa int NULL,
  ar_reparto int NULL,
  ar_stalist varchar(1) NULL,
  ar_ultagg datetime NULL,
  ar_contriva varchar(1) NULL,
  ar_oragg int NULL,
  ar_datins datetime NULL,
  ar_orins int NULL,
  ar_tipprom int NULL,
  ar_numecr int NULL,
  ar_areacm3 int NULL,
  ar_codvuo int NULL,
  ar_flricmar varchar(1) NULL,
  ar_codpdon int NULL,
  ar_ricar1 decimal(18,6) NULL,
  ar_ricar2 decimal(18,6) NULL,
  ar_garacq int NULL,
  ar_garven int NULL,
  ar_gesvar varchar(1) NULL DEFAULT 'N',
  ar_prevar varchar(1) NULL DEFAULT 'S',
  ar_prorig varchar(1) NULL,
  ar_percvst decimal(18,6) NULL,
  ar_codnomc varchar(12) NULL,
  ar_paeorig varchar(3) NULL,
  ar_livmindb int NULL,
  ar_coddb varchar(50) NULL,
  ar_stainv varchar(1) NULL,
  ar_consmrp varchar(1) NULL,
  ar_stasche varchar(1) NULL,
  ar_inesaur varchar(1) NULL,
  ar_note varchar(255) NULL,
  ar_tipoopz varchar(1) NULL,
  ar_polriord varchar(1) NULL,
  ar_fpfence int NULL,
  ar_rrfence int NULL,
  ar_sostituito varchar(50) NULL,
  ar_critico varchar(1) NULL,
  ar_codroot varchar(50) NULL DEFAULT ' ',
  ar_codvar1 varchar(10) NULL DEFAULT ' ',
  ar_codvar2 varchar(10) NULL,
  ar_codvar3 varchar(10) NULL,
  ar_nummisure int NULL,
  ar_contros int NULL,
  ar_pesoca decimal(18,6) NULL,
  ar_gestmatr varchar(1) NULL,
  ar_umdapr varchar(1) NULL,
  ar_magstock int NULL,
  ar_magprod int NULL,
  ar_magvend int NULL,
  ar_codappr int NULL,
  ar_codmarc int NULL,
  ar_tipokit varchar(1) NULL,
  ar_perqta decimal(18,6) NULL DEFAULT 1,
  ar_fcorrlt int NULL,
  ar_magnoconf int NULL,
  ar_codtipa int NULL,
  ar_verdb int NULL,
  ar_blocco varchar(1) NULL,
  ar_umdapra varchar(1) NULL,
  ar_opnome varchar(20) NULL,
  ar_gif1 varchar(255) NULL,
  ar_gif2 varchar(255) NULL,
  ar_ggant int NULL,
  ar_ggpost int NULL,
  ar_gescon varchar(1) NULL,
  ar_flmod varchar(1) NULL,
  ar_codimba int NULL,
  ar_misura1 decimal(18,6) NULL,
  ar_misura2 decimal(18,6) NULL,
  ar_misura3 decimal(18,6) NULL,
  ar_gesubic varchar(1) NULL,
  ar_gesfasi varchar(1) NULL,
  ar_volume decimal(18,6) NULL,
  ar_makebuy varchar(1) NULL,
  ar_sublotto decimal(18,6) NULL,
  ar_maxlotto decimal(18,6) NULL,
  ar_ggragg int NULL,
  ar_ripriord varchar(1) NULL,
  ar_perragg varchar(1) NULL,
  ar_gestser varchar(1) NULL,
  ar_tipitemcp3 varchar(1) NULL,
  ar_anno int NULL,
  ar_codstag int NULL,
  ar_cartric varchar(255) NULL,
  ar_cartcanas varchar(255) NULL,
  ar_cartcanol varchar(255) NULL,
  ar_scosic decimal(18,6) NULL,
  ar_codcla1 varchar(20) NULL,
  ar_codcla2 varchar(20) NULL,
  ar_codcla3 varchar(20) NULL,
  ar_codcla4 varchar(20) NULL,
  ar_codcla5 varchar(20) NULL,
  PRIMARY KEY (codditt, ar_codart)
);
CREATE TABLE listini (
  lc_progr int IDENTITY(1,1) NOT NULL,
  codditt varchar(12) NOT NULL,
  lc_codart varchar(50) NOT NULL,
  lc_codlavo int NOT NULL DEFAULT 0,
  lc_conto int NOT NULL DEFAULT 0,
  lc_coddest int NOT NULL DEFAULT 0,
  lc_codvalu int NOT NULL DEFAULT 0,
  lc_codtpro int NOT NULL DEFAULT 0,
  lc_listino int NOT NULL DEFAULT 0,
  lc_datagg datetime NOT NULL DEFAULT '1900-01-01T00:00:00',
  lc_tipo varchar(1) NOT NULL DEFAULT ' ',
  lc_prezzo decimal(18,6) NOT NULL DEFAULT 0,
  lc_datscad datetime NOT NULL DEFAULT '2099-12-31T00:00:00',
  lc_daquant decimal(18,6) NOT NULL DEFAULT 0,
  lc_aquant decimal(18,6) NOT NULL DEFAULT 9999999999,
  lc_perqta decimal(18,6) NOT NULL DEFAULT 1,
  lc_unmis varchar(3) NOT NULL DEFAULT ' ',
  lc_note varchar(255) NULL,
  lc_netto varchar(1) NOT NULL DEFAULT 'N',
  lc_fase int NOT NULL DEFAULT 0,
  lc_ultagg datetime NULL,
  lc_codcas varchar(10) NOT NULL DEFAULT ' ',
  PRIMARY KEY (lc_progr)
);
CREATE VIEW busvw_listini AS SELECT * FROM listini;
CREATE TABLE sconti (
  codditt varchar(12) NOT NULL,
  so_codart varchar(50) NOT NULL DEFAULT ' ',
  so_fase int NOT NULL DEFAULT 0,
  so_clscan int NOT NULL DEFAULT 0,
  so_clscar int NOT NULL DEFAULT 0,
  so_conto int NOT NULL DEFAULT 0,
  so_coddest int NOT NULL DEFAULT 0,
  so_codtpro int NOT NULL DEFAULT 0,
  so_datagg datetime NOT NULL DEFAULT '1900-01-01T00:00:00',
  so_daquant decimal(18,6) NOT NULL DEFAULT 0,
  so_aquant decimal(18,6) NOT NULL DEFAULT 9999999999,
  so_datscad datetime NOT NULL DEFAULT '2099-12-31T00:00:00',
  so_unmis varchar(3) NOT NULL DEFAULT ' ',
  so_scont1 decimal(18,6) NOT NULL DEFAULT 0,
  so_scont2 decimal(18,6) NOT NULL DEFAULT 0,
  so_scont3 decimal(18,6) NOT NULL DEFAULT 0,
  so_scont4 decimal(18,6) NOT NULL DEFAULT 0,
  so_scont5 decimal(18,6) NOT NULL DEFAULT 0,
  so_scont6 decimal(18,6) NOT NULL DEFAULT 0,
  so_ultagg datetime NULL,
  PRIMARY KEY (codditt, so_codart, so_fase, so_clscan, so_clscar, so_conto, so_coddest, so_codtpro, so_datagg, so_daquant)
);
CREATE TABLE perprov (
  codditt varchar(12) NOT NULL,
  per_codart varchar(50) NOT NULL DEFAULT ' ',
  per_codcage int NOT NULL DEFAULT 0,
  per_clpran int NOT NULL DEFAULT 0,
  per_clprar int NOT NULL DEFAULT 0,
  per_conto int NOT NULL DEFAULT 0,
  per_coddest int NOT NULL DEFAULT 0,
  per_codtpro int NOT NULL DEFAULT 0,
  per_datagg datetime NOT NULL DEFAULT '1900-01-01T00:00:00',
  per_datscad datetime NOT NULL DEFAULT '2099-12-31T00:00:00',
  per_provv decimal(18,6) NOT NULL DEFAULT 0,
  per_vprovv decimal(18,6) NOT NULL DEFAULT 0,
  per_unmis varchar(3) NOT NULL DEFAULT ' ',
  per_ultagg datetime NULL,
  PRIMARY KEY (codditt, per_codart, per_codcage, per_clpran, per_clprar, per_conto, per_coddest, per_codtpro, per_datagg)
);
CREATE TABLE anagra (
  codditt varchar(12) NOT NULL,
  an_conto int NOT NULL,
  an_ultagg datetime NULL,
  an_contfatt int NULL DEFAULT 0,
  an_tipo varchar(1) NULL,
  an_stato varchar(3) NULL,
  an_descr1 varchar(50) NULL,
  an_zona int NULL,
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
  lp_commeca int NOT NULL DEFAULT 0,
  lp_ubicaz varchar(18) NOT NULL DEFAULT ' ',
  lp_ordin decimal(18,6) NULL,
  lp_impeg decimal(18,6) NULL,
  lp_prenot decimal(18,6) NULL,
  lp_esist01 decimal(18,6) NULL, lp_esist02 decimal(18,6) NULL, lp_esist03 decimal(18,6) NULL, lp_esist04 decimal(18,6) NULL, lp_esist05 decimal(18,6) NULL, lp_esist06 decimal(18,6) NULL, lp_esist07 decimal(18,6) NULL, lp_esist08 decimal(18,6) NULL, lp_esist09 decimal(18,6) NULL, lp_esist10 decimal(18,6) NULL, lp_esist11 decimal(18,6) NULL, lp_esist12 decimal(18,6) NULL, lp_esist13 decimal(18,6) NULL, lp_esist14 decimal(18,6) NULL, lp_esist15 decimal(18,6) NULL, lp_esist16 decimal(18,6) NULL, lp_esist17 decimal(18,6) NULL, lp_esist18 decimal(18,6) NULL, lp_esist19 decimal(18,6) NULL, lp_esist20 decimal(18,6) NULL, lp_esist21 decimal(18,6) NULL, lp_esist22 decimal(18,6) NULL, lp_esist23 decimal(18,6) NULL, lp_esist24 decimal(18,6) NULL,
  lp_ordin01 decimal(18,6) NULL, lp_ordin02 decimal(18,6) NULL, lp_ordin03 decimal(18,6) NULL, lp_ordin04 decimal(18,6) NULL, lp_ordin05 decimal(18,6) NULL, lp_ordin06 decimal(18,6) NULL, lp_ordin07 decimal(18,6) NULL, lp_ordin08 decimal(18,6) NULL, lp_ordin09 decimal(18,6) NULL, lp_ordin10 decimal(18,6) NULL, lp_ordin11 decimal(18,6) NULL, lp_ordin12 decimal(18,6) NULL, lp_ordin13 decimal(18,6) NULL, lp_ordin14 decimal(18,6) NULL, lp_ordin15 decimal(18,6) NULL, lp_ordin16 decimal(18,6) NULL, lp_ordin17 decimal(18,6) NULL, lp_ordin18 decimal(18,6) NULL, lp_ordin19 decimal(18,6) NULL, lp_ordin20 decimal(18,6) NULL, lp_ordin21 decimal(18,6) NULL, lp_ordin22 decimal(18,6) NULL, lp_ordin23 decimal(18,6) NULL, lp_ordin24 decimal(18,6) NULL,
  lp_impeg01 decimal(18,6) NULL, lp_impeg02 decimal(18,6) NULL, lp_impeg03 decimal(18,6) NULL, lp_impeg04 decimal(18,6) NULL, lp_impeg05 decimal(18,6) NULL, lp_impeg06 decimal(18,6) NULL, lp_impeg07 decimal(18,6) NULL, lp_impeg08 decimal(18,6) NULL, lp_impeg09 decimal(18,6) NULL, lp_impeg10 decimal(18,6) NULL, lp_impeg11 decimal(18,6) NULL, lp_impeg12 decimal(18,6) NULL, lp_impeg13 decimal(18,6) NULL, lp_impeg14 decimal(18,6) NULL, lp_impeg15 decimal(18,6) NULL, lp_impeg16 decimal(18,6) NULL, lp_impeg17 decimal(18,6) NULL, lp_impeg18 decimal(18,6) NULL, lp_impeg19 decimal(18,6) NULL, lp_impeg20 decimal(18,6) NULL, lp_impeg21 decimal(18,6) NULL, lp_impeg22 decimal(18,6) NULL, lp_impeg23 decimal(18,6) NULL, lp_impeg24 decimal(18,6) NULL,
  lp_prenot01 decimal(18,6) NULL, lp_prenot02 decimal(18,6) NULL, lp_prenot03 decimal(18,6) NULL, lp_prenot04 decimal(18,6) NULL, lp_prenot05 decimal(18,6) NULL, lp_prenot06 decimal(18,6) NULL, lp_prenot07 decimal(18,6) NULL, lp_prenot08 decimal(18,6) NULL, lp_prenot09 decimal(18,6) NULL, lp_prenot10 decimal(18,6) NULL, lp_prenot11 decimal(18,6) NULL, lp_prenot12 decimal(18,6) NULL, lp_prenot13 decimal(18,6) NULL, lp_prenot14 decimal(18,6) NULL, lp_prenot15 decimal(18,6) NULL, lp_prenot16 decimal(18,6) NULL, lp_prenot17 decimal(18,6) NULL, lp_prenot18 decimal(18,6) NULL, lp_prenot19 decimal(18,6) NULL, lp_prenot20 decimal(18,6) NULL, lp_prenot21 decimal(18,6) NULL, lp_prenot22 decimal(18,6) NULL, lp_prenot23 decimal(18,6) NULL, lp_prenot24 decimal(18,6) NULL,
  PRIMARY KEY (codditt, lp_codart, lp_magaz, lp_fase, lp_commeca, lp_lotto, lp_ubicaz)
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
  lsa_fase int NOT NULL DEFAULT 0,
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
  tb_dtulaca datetime NULL,
  tb_dtulap datetime NULL,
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
  og_codcont varchar(3) NULL,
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
CREATE TABLE barcode (
  codditt varchar(12) NOT NULL,
  bc_code varchar(50) NOT NULL,
  bc_codart varchar(50) NOT NULL,
  bc_unmis varchar(3) NULL,
  bc_quant decimal(18,6) NULL,
  bc_fase int NULL,
  bc_tagl varchar(4) NULL,
  bc_tipo varchar(1) NULL,
  bc_datins datetime NULL,
  bc_orins int NULL,
  bc_datagg datetime NULL,
  bc_oragg int NULL,
  PRIMARY KEY (codditt, bc_code)
);
CREATE TABLE codarfo (
  codditt varchar(12) NOT NULL,
  caf_conto int NOT NULL,
  caf_codart varchar(50) NOT NULL,
  caf_codarfo varchar(50) NULL,
  caf_desnote varchar(50) NULL,
  caf_rrfence int NULL,
  caf_fcorrlt int NULL,
  caf_ultagg datetime NULL,
  caf_opnome varchar(20) NULL,
  caf_percrip decimal(18,6) NULL,
  PRIMARY KEY (codditt, caf_conto, caf_codart)
);
CREATE TABLE artval (
  codditt varchar(12) NOT NULL,
  ax_codart varchar(50) NOT NULL,
  ax_codvalu int NOT NULL,
  ax_descr varchar(40) NULL,
  ax_desint varchar(40) NULL,
  ax_note varchar(255) NULL,
  ax_ultagg datetime NULL,
  PRIMARY KEY (codditt, ax_codart, ax_codvalu)
);
CREATE TABLE artmaga (
  codditt varchar(12) NOT NULL,
  am_codart varchar(50) NOT NULL,
  am_codmaga int NOT NULL,
  am_fase int NOT NULL,
  am_ubicaz varchar(18) NULL,
  PRIMARY KEY (codditt, am_codart, am_codmaga, am_fase)
);
CREATE TABLE artprox (
  codditt varchar(12) NOT NULL,
  apx_codart varchar(50) NOT NULL,
  apx_ultcos decimal(18,6) NULL DEFAULT 0,
  apx_fase int NOT NULL DEFAULT 0,
  apx_peucos decimal(18,6) NOT NULL DEFAULT 0,
  apx_qtalif decimal(18,6) NOT NULL DEFAULT 0,
  apx_vqtalif decimal(18,6) NOT NULL DEFAULT 0,
  apx_giaini decimal(18,6) NOT NULL DEFAULT 0,
  apx_vgiaini decimal(18,6) NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, apx_codart)
);
CREATE TABLE artpro (
  codditt varchar(12) NOT NULL,
  ap_codart varchar(50) NOT NULL,
  ap_magaz int NOT NULL,
  ap_fase int NOT NULL DEFAULT 0,
  ap_esist decimal(18,6) NULL DEFAULT 0,
  ap_prenot decimal(18,6) NULL,
  ap_impeg decimal(18,6) NULL,
  ap_ordin decimal(18,6) NULL,
  PRIMARY KEY (codditt, ap_codart, ap_magaz, ap_fase)
);
CREATE TABLE artprotc (
  codditt varchar(12) NOT NULL,
  apt_codart varchar(50) NOT NULL,
  apt_magaz int NOT NULL,
  apt_esist01 decimal(18,6) NULL, apt_esist02 decimal(18,6) NULL, apt_esist03 decimal(18,6) NULL, apt_esist04 decimal(18,6) NULL, apt_esist05 decimal(18,6) NULL, apt_esist06 decimal(18,6) NULL, apt_esist07 decimal(18,6) NULL, apt_esist08 decimal(18,6) NULL, apt_esist09 decimal(18,6) NULL, apt_esist10 decimal(18,6) NULL, apt_esist11 decimal(18,6) NULL, apt_esist12 decimal(18,6) NULL, apt_esist13 decimal(18,6) NULL, apt_esist14 decimal(18,6) NULL, apt_esist15 decimal(18,6) NULL, apt_esist16 decimal(18,6) NULL, apt_esist17 decimal(18,6) NULL, apt_esist18 decimal(18,6) NULL, apt_esist19 decimal(18,6) NULL, apt_esist20 decimal(18,6) NULL, apt_esist21 decimal(18,6) NULL, apt_esist22 decimal(18,6) NULL, apt_esist23 decimal(18,6) NULL, apt_esist24 decimal(18,6) NULL,
  apt_ordin01 decimal(18,6) NULL, apt_ordin02 decimal(18,6) NULL, apt_ordin03 decimal(18,6) NULL, apt_ordin04 decimal(18,6) NULL, apt_ordin05 decimal(18,6) NULL, apt_ordin06 decimal(18,6) NULL, apt_ordin07 decimal(18,6) NULL, apt_ordin08 decimal(18,6) NULL, apt_ordin09 decimal(18,6) NULL, apt_ordin10 decimal(18,6) NULL, apt_ordin11 decimal(18,6) NULL, apt_ordin12 decimal(18,6) NULL, apt_ordin13 decimal(18,6) NULL, apt_ordin14 decimal(18,6) NULL, apt_ordin15 decimal(18,6) NULL, apt_ordin16 decimal(18,6) NULL, apt_ordin17 decimal(18,6) NULL, apt_ordin18 decimal(18,6) NULL, apt_ordin19 decimal(18,6) NULL, apt_ordin20 decimal(18,6) NULL, apt_ordin21 decimal(18,6) NULL, apt_ordin22 decimal(18,6) NULL, apt_ordin23 decimal(18,6) NULL, apt_ordin24 decimal(18,6) NULL,
  apt_impeg01 decimal(18,6) NULL, apt_impeg02 decimal(18,6) NULL, apt_impeg03 decimal(18,6) NULL, apt_impeg04 decimal(18,6) NULL, apt_impeg05 decimal(18,6) NULL, apt_impeg06 decimal(18,6) NULL, apt_impeg07 decimal(18,6) NULL, apt_impeg08 decimal(18,6) NULL, apt_impeg09 decimal(18,6) NULL, apt_impeg10 decimal(18,6) NULL, apt_impeg11 decimal(18,6) NULL, apt_impeg12 decimal(18,6) NULL, apt_impeg13 decimal(18,6) NULL, apt_impeg14 decimal(18,6) NULL, apt_impeg15 decimal(18,6) NULL, apt_impeg16 decimal(18,6) NULL, apt_impeg17 decimal(18,6) NULL, apt_impeg18 decimal(18,6) NULL, apt_impeg19 decimal(18,6) NULL, apt_impeg20 decimal(18,6) NULL, apt_impeg21 decimal(18,6) NULL, apt_impeg22 decimal(18,6) NULL, apt_impeg23 decimal(18,6) NULL, apt_impeg24 decimal(18,6) NULL,
  apt_prenot01 decimal(18,6) NULL, apt_prenot02 decimal(18,6) NULL, apt_prenot03 decimal(18,6) NULL, apt_prenot04 decimal(18,6) NULL, apt_prenot05 decimal(18,6) NULL, apt_prenot06 decimal(18,6) NULL, apt_prenot07 decimal(18,6) NULL, apt_prenot08 decimal(18,6) NULL, apt_prenot09 decimal(18,6) NULL, apt_prenot10 decimal(18,6) NULL, apt_prenot11 decimal(18,6) NULL, apt_prenot12 decimal(18,6) NULL, apt_prenot13 decimal(18,6) NULL, apt_prenot14 decimal(18,6) NULL, apt_prenot15 decimal(18,6) NULL, apt_prenot16 decimal(18,6) NULL, apt_prenot17 decimal(18,6) NULL, apt_prenot18 decimal(18,6) NULL, apt_prenot19 decimal(18,6) NULL, apt_prenot20 decimal(18,6) NULL, apt_prenot21 decimal(18,6) NULL, apt_prenot22 decimal(18,6) NULL, apt_prenot23 decimal(18,6) NULL, apt_prenot24 decimal(18,6) NULL,
  PRIMARY KEY (codditt, apt_codart, apt_magaz)
);
CREATE TABLE tabtagl (
  codditt varchar(12) NOT NULL,
  tb_codtagl int NOT NULL,
  tb_dest01 varchar(4) NULL, tb_dest02 varchar(4) NULL, tb_dest03 varchar(4) NULL, tb_dest04 varchar(4) NULL, tb_dest05 varchar(4) NULL, tb_dest06 varchar(4) NULL, tb_dest07 varchar(4) NULL, tb_dest08 varchar(4) NULL, tb_dest09 varchar(4) NULL, tb_dest10 varchar(4) NULL, tb_dest11 varchar(4) NULL, tb_dest12 varchar(4) NULL, tb_dest13 varchar(4) NULL, tb_dest14 varchar(4) NULL, tb_dest15 varchar(4) NULL, tb_dest16 varchar(4) NULL, tb_dest17 varchar(4) NULL, tb_dest18 varchar(4) NULL, tb_dest19 varchar(4) NULL, tb_dest20 varchar(4) NULL, tb_dest21 varchar(4) NULL, tb_dest22 varchar(4) NULL, tb_dest23 varchar(4) NULL, tb_dest24 varchar(4) NULL,
  PRIMARY KEY (codditt, tb_codtagl)
);
CREATE TABLE artest (
  codditt varchar(12) NOT NULL,
  ae_codartf varchar(50) NOT NULL,
  ae_forn int NOT NULL,
  ae_codmarc int NOT NULL,
  ae_codart varchar(50) NULL,
  ae_siglaforn varchar(10) NULL,
  ae_descr varchar(40) NULL,
  ae_desint varchar(40) NULL,
  ae_unmis varchar(3) NULL,
  ae_confez2 varchar(3) NULL,
  ae_qtacon2 decimal(18,6) NULL,
  ae_codiva int NULL,
  ae_gruppo int NULL,
  ae_sotgru int NULL,
  ae_clascon int NULL,
  ae_minordin decimal(18,6) NULL,
  ae_sostit varchar(50) NULL,
  ae_sostituito varchar(50) NULL,
  ae_status varchar(1) NULL,
  ae_ultagg datetime NULL,
  ae_famprod varchar(6) NULL,
  ae_codnomc varchar(12) NULL,
  ae_pesolor decimal(18,6) NULL,
  ae_pesonet decimal(18,6) NULL,
  ae_note varchar(255) NULL,
  ae_rrfence int NULL,
  ae_volume decimal(18,6) NULL,
  ae_sublotto decimal(18,6) NULL,
  ae_descrl1 varchar(40) NULL,
  ae_desintl1 varchar(40) NULL,
  ae_descrl2 varchar(40) NULL,
  ae_desintl2 varchar(40) NULL,
  ae_descrl3 varchar(40) NULL,
  ae_desintl3 varchar(40) NULL,
  ae_codeump varchar(50) NULL,
  ae_codeconf varchar(50) NULL,
  ae_prezzopu decimal(18,6) NULL,
  ae_dataggpu datetime NULL,
  ae_prezzogr decimal(18,6) NULL,
  ae_datagggr datetime NULL,
  PRIMARY KEY (codditt, ae_codartf, ae_forn, ae_codmarc)
);
CREATE TABLE artfasi (
  codditt varchar(12) NOT NULL,
  af_codart varchar(50) NOT NULL,
  af_fase int NOT NULL,
  af_descr varchar(40) NULL,
  af_codlavo int NULL,
  af_ultagg datetime NULL,
  af_opnome varchar(20) NULL,
  af_livmindb int NULL,
  af_rrfence int NULL,
  af_fcorrlt int NULL,
  af_makebuy varchar(1) NULL,
  PRIMARY KEY (codditt, af_codart, af_fase)
);
CREATE TABLE allole (
  codditt varchar(12) NOT NULL,
  ao_progress int NOT NULL,
  ao_tipo varchar(1) NOT NULL,
  ao_codice int NULL,
  ao_strcod varchar(50) NULL,
  ao_tipodoc varchar(1) NULL,
  ao_annodoc int NULL,
  ao_seriedoc varchar(3) NULL,
  ao_numdoc int NULL,
  ao_rigadoc int NULL,
  ao_commeca int NULL,
  ao_lotto int NULL,
  ao_matric varchar(40) NULL,
  ao_descr varchar(255) NULL,
  ao_classe varchar(1) NULL,
  ao_classeole varchar(1) NULL,
  ao_descr2 varchar(255) NULL,
  ao_argom varchar(50) NULL,
  ao_ultagg datetime NULL,
  ao_datins datetime NULL,
  ao_ubicaz varchar(50) NULL,
  ao_autore varchar(50) NULL,
  ao_redattore varchar(50) NULL,
  ao_progresl int NULL,
  ao_cartella varchar(255) NULL,
  ao_nomedoc varchar(255) NULL,
  ao_tipork varchar(1) NULL,
  ao_controp int NULL,
  ao_codlead int NULL,
  ao_codoppo int NULL,
  ao_codchia int NULL,
  ao_numcontr int NULL,
  PRIMARY KEY (codditt, ao_progress)
);
CREATE TABLE tabcont (
  codditt varchar(12) NOT NULL,
  tb_codcont varchar(3) NOT NULL,
  tb_descont varchar(40) NULL,
  tb_descont2 varchar(40) NULL,
  PRIMARY KEY (codditt, tb_codcont)
);
CREATE TABLE probudget (
  codditt varchar(12) NOT NULL,
  pb_tipork varchar(1) NOT NULL,
  pb_riga decimal(18,6) NOT NULL,
  pb_subcommeca varchar(20) NULL,
  pb_conto int NULL,
  pb_origine varchar(1) NULL,
  pb_darave varchar(1) NULL,
  pb_unmis varchar(3) NULL,
  PRIMARY KEY (codditt, pb_tipork, pb_riga)
);
CREATE TABLE budget (
  codditt varchar(12) NOT NULL,
  bu_tipork varchar(1) NOT NULL,
  bu_escomp int NOT NULL,
  bu_commeca int NOT NULL,
  bu_codcena int NOT NULL,
  bu_codcfam varchar(6) NOT NULL,
  bu_riga decimal(18,6) NOT NULL,
  bu_subcommeca varchar(20) NULL,
  bu_conto int NULL,
  bu_origine varchar(1) NULL,
  bu_darave varchar(1) NULL,
  bu_unmis varchar(3) NULL,
  PRIMARY KEY (codditt, bu_tipork, bu_escomp, bu_commeca, bu_codcena, bu_codcfam, bu_riga)
);
CREATE TABLE probudgetd (
  codditt varchar(12) NOT NULL,
  pbd_tipork varchar(1) NOT NULL,
  pbd_riga decimal(18,6) NOT NULL,
  pbd_rigaa int NOT NULL,
  pbd_codart varchar(50) NULL,
  pbd_desart varchar(40) NULL,
  pbd_codlavo int NULL,
  pbd_deslavo varchar(40) NULL,
  pbd_unmis varchar(3) NULL,
  PRIMARY KEY (codditt, pbd_tipork, pbd_riga, pbd_rigaa)
);
CREATE TABLE budgetd (
  codditt varchar(12) NOT NULL,
  bud_tipork varchar(1) NOT NULL,
  bud_escomp int NOT NULL,
  bud_commeca int NOT NULL,
  bud_codcena int NOT NULL,
  bud_codcfam varchar(6) NOT NULL,
  bud_riga decimal(18,6) NOT NULL,
  bud_rigaa int NOT NULL,
  bud_codart varchar(50) NULL,
  bud_desart varchar(40) NULL,
  bud_codlavo int NULL,
  bud_deslavo varchar(40) NULL,
  bud_unmis varchar(3) NULL,
  PRIMARY KEY (codditt, bud_tipork, bud_escomp, bud_commeca, bud_codcena, bud_codcfam, bud_riga, bud_rigaa)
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
  tm_riferim varchar(50) NULL,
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
  mm_descr varchar(40) NULL DEFAULT ' ',
  mm_ump varchar(3) NULL,
  mm_quant decimal(18,6) NULL DEFAULT 0,
  mm_valore decimal(18,4) NULL DEFAULT 0,
  mm_codart varchar(50) NULL DEFAULT ' ',
  mm_colli decimal(18,6) NOT NULL DEFAULT 0,
  mm_perqta decimal(18,6) NOT NULL DEFAULT 1,
  mm_prezzo decimal(18,6) NOT NULL DEFAULT 0,
  mm_preziva decimal(18,6) NOT NULL DEFAULT 0,
  mm_prezvalc decimal(18,6) NOT NULL DEFAULT 0,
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
  tb_ccodcontr int NULL,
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
CREATE TABLE keymag (
  codditt varchar(12) NOT NULL,
  km_tipork varchar(1) NOT NULL,
  km_anno int NOT NULL,
  km_serie varchar(3) NOT NULL,
  km_numdoc int NOT NULL,
  km_riga int NOT NULL,
  km_codart varchar(50) NULL,
  km_fase int NULL DEFAULT 0,
  km_magaz int NULL,
  km_aammgg datetime NULL,
  km_causale int NULL,
  km_conto int NULL,
  km_carscar int NULL,
  PRIMARY KEY (codditt, km_tipork, km_anno, km_serie, km_numdoc, km_riga)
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
-- Data warehouse: the dimensions and measures of each scenario, the scenarios, the analyses
-- (tabdwim) with their selections, filters, calculated fields, views, layouts and saved history.
CREATE TABLE tabdime (
  tb_scenario int NOT NULL,
  tb_coddimd int NOT NULL,
  tb_gruppo int NOT NULL,
  tb_alias varchar(50) NOT NULL,
  tb_fieldname varchar(255) NULL,
  tb_fieldnamd varchar(255) NULL,
  tb_tipo varchar(1) NULL,
  tb_flcombo varchar(1) NULL,
  PRIMARY KEY (tb_scenario, tb_coddimd)
);
CREATE TABLE tabscen (
  tb_codscen int NOT NULL,
  tb_desscen varchar(50) NULL,
  tb_elabora varchar(1) NULL,
  tb_da int NULL,
  tb_a int NULL,
  tb_order varchar(255) NULL,
  PRIMARY KEY (tb_codscen)
);
CREATE TABLE tabdwim (
  codditt varchar(12) NOT NULL,
  tb_coddwim int NOT NULL,
  tb_dwscenario int NOT NULL,
  PRIMARY KEY (codditt, tb_coddwim)
);
CREATE TABLE dwselect (
  codditt varchar(12) NOT NULL,
  ds_coddwim int NOT NULL,
  ds_coddimd int NOT NULL,
  ds_valcombo varchar(1) NULL,
  PRIMARY KEY (codditt, ds_coddwim, ds_coddimd)
);
CREATE TABLE dwfilt (
  codditt varchar(12) NOT NULL,
  fi_coddwim int NOT NULL,
  fi_coddimd int NOT NULL,
  fi_progr int NOT NULL,
  fi_alias varchar(50) NULL,
  fi_tipocond varchar(20) NULL,
  fi_not varchar(1) NULL,
  fi_val1 varchar(255) NULL,
  fi_val2 varchar(255) NULL,
  fi_null varchar(1) NULL,
  PRIMARY KEY (codditt, fi_coddwim, fi_coddimd, fi_progr)
);
CREATE TABLE dwcamcal (
  codditt varchar(12) NOT NULL,
  cc_coddwim int NOT NULL,
  cc_progr int NOT NULL,
  PRIMARY KEY (codditt, cc_coddwim, cc_progr)
);
CREATE TABLE dwselvis (
  codditt varchar(12) NOT NULL,
  dsv_coddwim int NOT NULL,
  dsv_coddimd int NOT NULL,
  PRIMARY KEY (codditt, dsv_coddwim, dsv_coddimd)
);
CREATE TABLE dwcrus (
  codditt varchar(12) NOT NULL,
  dd_coddwim int NOT NULL,
  dd_alias varchar(50) NOT NULL,
  PRIMARY KEY (codditt, dd_coddwim, dd_alias)
);
CREATE TABLE dwlayoute (
  codditt varchar(12) NOT NULL,
  dl_coddwim int NOT NULL,
  PRIMARY KEY (codditt, dl_coddwim)
);
CREATE TABLE dwimsto (
  codditt varchar(12) NOT NULL,
  tb_coddwim int NOT NULL,
  tb_dataora datetime NOT NULL,
  PRIMARY KEY (codditt, tb_coddwim, tb_dataora)
);
CREATE TABLE dwselsto (
  codditt varchar(12) NOT NULL,
  ds_coddwim int NOT NULL,
  ds_dataora datetime NOT NULL,
  ds_coddimd int NOT NULL,
  PRIMARY KEY (codditt, ds_coddwim, ds_dataora, ds_coddimd)
);
CREATE TABLE dwfilsto (
  codditt varchar(12) NOT NULL,
  fi_coddwim int NOT NULL,
  fi_dataora datetime NOT NULL,
  fi_coddimd int NOT NULL,
  fi_progr int NOT NULL,
  PRIMARY KEY (codditt, fi_coddwim, fi_dataora, fi_coddimd, fi_progr)
);
CREATE TABLE dwcamsto (
  codditt varchar(12) NOT NULL,
  cc_coddwim int NOT NULL,
  cc_dataora datetime NOT NULL,
  cc_progr int NOT NULL,
  PRIMARY KEY (codditt, cc_coddwim, cc_dataora, cc_progr)
);
CREATE TABLE dwsevsto (
  codditt varchar(12) NOT NULL,
  dsv_coddwim int NOT NULL,
  dsv_dataora datetime NOT NULL,
  dsv_coddimd int NOT NULL,
  PRIMARY KEY (codditt, dsv_coddwim, dsv_dataora, dsv_coddimd)
);
CREATE TABLE dwlaysto (
  codditt varchar(12) NOT NULL,
  dl_coddwim int NOT NULL,
  dl_dataora datetime NOT NULL,
  PRIMARY KEY (codditt, dl_coddwim, dl_dataora)
);
CREATE TABLE tabaext (
  codditt varchar(12) NOT NULL,
  tb_tipork varchar(1) NOT NULL,
  tb_helpcom1_A varchar(30) NULL,
  tb_helpcom1_B varchar(30) NULL,
  tb_helpcom1_C varchar(30) NULL,
  tb_helpcom1_D varchar(30) NULL,
  tb_helpcom1_E varchar(30) NULL,
  tb_helpcom1_F varchar(30) NULL,
  tb_helpcom1_G varchar(30) NULL,
  tb_helpcom1_H varchar(30) NULL,
  tb_helpcom1_I varchar(30) NULL,
  tb_helpcom2_A varchar(30) NULL,
  tb_helpcom2_B varchar(30) NULL,
  tb_helpcom2_C varchar(30) NULL,
  tb_helpcom2_D varchar(30) NULL,
  tb_helpcom2_E varchar(30) NULL,
  tb_helpcom3_A varchar(30) NULL,
  tb_helpcom3_B varchar(30) NULL,
  tb_helpcom3_C varchar(30) NULL,
  tb_helpcom3_D varchar(30) NULL,
  tb_helpcom3_E varchar(30) NULL,
  tb_helpcom3_F varchar(30) NULL,
  tb_helpcom3_G varchar(30) NULL,
  tb_helpcom3_H varchar(30) NULL,
  tb_helpcom3_I varchar(30) NULL,
  tb_helpcom3_L varchar(30) NULL,
  tb_helpcom3_M varchar(30) NULL,
  tb_helpcom3_N varchar(30) NULL,
  tb_helpcom3_O varchar(30) NULL,
  tb_helpcom3_P varchar(30) NULL,
  tb_helpcom3_Q varchar(30) NULL,
  tb_helpcom3_R varchar(30) NULL,
  tb_helpcom3_S varchar(30) NULL,
  tb_helpcom3_T varchar(30) NULL,
  tb_helpcom3_U varchar(30) NULL,
  tb_helpcom3_V varchar(30) NULL,
  PRIMARY KEY (codditt, tb_tipork)
);
CREATE TABLE dwarehe (
  codditt varchar(12) NOT NULL,
  dw_scenario int NOT NULL,
  dw_tipork varchar(1) NOT NULL,
  dw_anno int NOT NULL,
  dw_serie varchar(3) NOT NULL,
  dw_numdoc int NOT NULL,
  dw_riga int NOT NULL,
  dw_conto int NULL,
  dw_codart varchar(50) NULL,
  dw_datmov datetime NULL,
  dw_colli decimal(18,6) NULL,
  dw_valore decimal(18,4) NULL,
  PRIMARY KEY (codditt, dw_scenario, dw_tipork, dw_anno, dw_serie, dw_numdoc, dw_riga)
);
CREATE TABLE anaext (
  codditt varchar(12) NOT NULL,
  ax_conto int NOT NULL,
  ax_coddest int NOT NULL,
  ax_combo1 varchar(1) NULL,
  PRIMARY KEY (codditt, ax_conto, ax_coddest)
);
CREATE TABLE tabzone (
  codditt varchar(12) NOT NULL,
  tb_codzone int NOT NULL,
  tb_deszone varchar(30) NULL,
  PRIMARY KEY (codditt, tb_codzone)
);
CREATE TABLE artroot (
  codditt varchar(12) NOT NULL,
  arr_codroot varchar(50) NOT NULL,
  PRIMARY KEY (codditt, arr_codroot)
);
-- The chain of scenario 9 (activities, calls, leads) and busvw_artico_cla1, the view of the
-- articles' first-level classification, here a table.
CREATE TABLE attconscd (
  codditt varchar(12) NOT NULL,
  acd_codattc int NOT NULL,
  acd_riga int NOT NULL,
  PRIMARY KEY (codditt, acd_codattc, acd_riga)
);
CREATE TABLE attconsc (
  codditt varchar(12) NOT NULL,
  ac_codattc int NOT NULL,
  ac_codchia int NULL,
  PRIMARY KEY (codditt, ac_codattc)
);
CREATE TABLE nnchiam (
  codditt varchar(12) NOT NULL,
  op_codchia int NOT NULL,
  op_codlead int NULL,
  op_codart varchar(50) NULL,
  PRIMARY KEY (codditt, op_codchia)
);
CREATE TABLE busvw_artico_cla1 (
  codditt varchar(12) NOT NULL,
  ar_codart varchar(50) NOT NULL,
  cl_codcla varchar(20) NULL,
  PRIMARY KEY (codditt, ar_codart)
);
CREATE TABLE cambi (
  ca_codvalu int NOT NULL,
  ca_data datetime NOT NULL,
  ca_cambio decimal(18,6) NOT NULL,
  PRIMARY KEY (ca_codvalu, ca_data)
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
CREATE TABLE tabcaum (
  tb_codcaum int NOT NULL,
  tb_valoriz int NOT NULL DEFAULT 0,
  tb_vvaloriz int NOT NULL DEFAULT 0,
  PRIMARY KEY (tb_codcaum)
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
CREATE TABLE tabcage (
  codditt varchar(12) NOT NULL,
  tb_codcage int NOT NULL,
  tb_tiptab varchar(1) NOT NULL DEFAULT 'S',
  tb_agetipodir int NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tb_codcage)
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
