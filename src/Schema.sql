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
  ar_codroot varchar(50) NULL,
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
CREATE TABLE anagra (
  codditt varchar(12) NOT NULL,
  an_conto int NOT NULL,
  an_descr1 varchar(50) NULL,
  an_zona int NULL,
  PRIMARY KEY (codditt, an_conto)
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
CREATE TABLE leads (
  codditt varchar(12) NOT NULL,
  le_codlead int NOT NULL,
  PRIMARY KEY (codditt, le_codlead)
);
CREATE TABLE busvw_artico_cla1 (
  codditt varchar(12) NOT NULL,
  ar_codart varchar(50) NOT NULL,
  cl_codcla varchar(20) NULL,
  PRIMARY KEY (codditt, ar_codart)
);
