-- Schema of the point of sale's database (SQLite). The data layer runs it on an empty file.
-- Every table is keyed by company (codditt). Headers and lines keep their own prefixes:
-- tickets TESTCOM/MOVCOM (tc_/mc_), documents TESTMAG/MOVMAG (tm_/mm_), orders TESTORD/MOVORD (td_/mo_).

CREATE TABLE DBVERSION (dv_versione INT DEFAULT 0, dv_release INT DEFAULT 0);
INSERT INTO DBVERSION (dv_versione, dv_release) VALUES (21, 8);

-- Settings of the programs (GetSettingBus): codditt '' holds the general ones.
CREATE TABLE SETTINGS (
  codditt VARCHAR(12) DEFAULT '',
  st_prog VARCHAR(30) DEFAULT '',
  st_sezione VARCHAR(30) DEFAULT '',
  st_sottosez VARCHAR(30) DEFAULT '',
  st_chiave VARCHAR(60) DEFAULT '',
  st_valore VARCHAR(255) DEFAULT ''
);

-- Personalisations of the retail (LeggiPers): one row per value.
CREATE TABLE PERSONAL (
  codditt VARCHAR(12) DEFAULT '',
  pe_nome VARCHAR(60) DEFAULT '',
  pe_riga INT DEFAULT 0,
  val VARCHAR(255) DEFAULT ''
);

-- Numbering (LegNuma/AggNuma): the last number used by type, series and year.
CREATE TABLE NUMERAZ (
  codditt VARCHAR(12) DEFAULT '',
  nu_tipo VARCHAR(3) DEFAULT '',
  nu_serie VARCHAR(12) DEFAULT ' ',
  nu_anno INT DEFAULT 0,
  nu_numero INT DEFAULT 0
);

-- Workstations, found by the machine's name.
CREATE TABLE TABREPC (
  codditt VARCHAR(12) DEFAULT '',
  tb_codrepc VARCHAR(60) DEFAULT '',
  tb_desrepc VARCHAR(60) DEFAULT '',
  tb_codrere INT DEFAULT 0,
  tb_fittizio VARCHAR(1) DEFAULT 'N',
  tb_codreec INT DEFAULT 0,
  tb_codcpos INT DEFAULT 0
);

-- Departments.
CREATE TABLE TABRERE (
  codditt VARCHAR(12) DEFAULT '',
  tb_codrere INT DEFAULT 0,
  tb_desrere VARCHAR(60) DEFAULT '',
  tb_codstab INT DEFAULT 0,
  tb_codmagr INT DEFAULT 0,
  tb_codmagd INT DEFAULT 0,
  tb_flpresco VARCHAR(1) DEFAULT '',
  tb_clascon INT DEFAULT 0,
  tb_flprelis VARCHAR(1) DEFAULT '',
  tb_listino INT DEFAULT 0
);

-- Stores.
CREATE TABLE TABSTAB (
  codditt VARCHAR(12) DEFAULT '',
  tb_codstab INT DEFAULT 0,
  tb_desstab VARCHAR(60) DEFAULT '',
  tb_cliepriv INT DEFAULT 0,
  tb_seriedef VARCHAR(3) DEFAULT ' '
);

-- Sales settings (row 1).
CREATE TABLE TABPEVE (
  codditt VARCHAR(12) DEFAULT '',
  tb_codpeve INT DEFAULT 0,
  tb_iva15 INT DEFAULT 0,
  tb_ivainc INT DEFAULT 0,
  tb_ivainc2 INT DEFAULT 0,
  tb_ivainc3 INT DEFAULT 0,
  tb_datfinivainc2 DATETIME,
  tb_datfinivainc3 DATETIME,
  tb_vtipobf INT DEFAULT 0,
  tb_vcontro INT DEFAULT 0,
  tb_vmagazz INT DEFAULT 0,
  tb_vcaumag INT DEFAULT 0,
  tb_vlistin INT DEFAULT 0,
  tb_vscorpo VARCHAR(1) DEFAULT 'N',
  tb_vcautra INT DEFAULT 0,
  tb_vacurad VARCHAR(1) DEFAULT '',
  tb_vdatora VARCHAR(1) DEFAULT '',
  tb_conclpriv INT DEFAULT 0
);

-- Purchase settings (row 1).
CREATE TABLE TABPEAC (
  codditt VARCHAR(12) DEFAULT '',
  tb_codpeac INT DEFAULT 0,
  tb_aiva15 INT DEFAULT 0,
  tb_aivainc INT DEFAULT 0,
  tb_atipobf INT DEFAULT 0,
  tb_acontro INT DEFAULT 0,
  tb_amagazz INT DEFAULT 0,
  tb_acaumag INT DEFAULT 0,
  tb_alistin INT DEFAULT 0,
  tb_listcstd INT DEFAULT 0,
  tb_causcapro INT DEFAULT 0,
  tb_ascorpo VARCHAR(1) DEFAULT 'N'
);

-- Payments, with their instalment terms: tb_numrate instalments of type tb_tippaga, the first
-- tb_ggprima days after the reference date (after the end of its month when tb_decpaga is 2),
-- then one every tb_ggrate days, and tb_ivaprima 'S' puts all the VAT on the first instalment.
CREATE TABLE TABPAGA (
  codditt VARCHAR(12) DEFAULT '',
  tb_codpaga INT DEFAULT 0,
  tb_despaga VARCHAR(60) DEFAULT '',
  tb_tippaga INT DEFAULT 1,
  tb_tipincecr VARCHAR(1) DEFAULT '',
  tb_numrate INT DEFAULT 1,
  tb_decpaga INT DEFAULT 0,
  tb_speinca DECIMAL(18,6) DEFAULT 0,
  tb_scopaga DECIMAL(18,6) DEFAULT 0,
  tb_ggprima INT DEFAULT 0,
  tb_ggrate INT DEFAULT 30,
  tb_ivaprima VARCHAR(1) DEFAULT 'N'
);

-- Bill/invoice types of the documents.
CREATE TABLE TABTPBF (
  codditt VARCHAR(12) DEFAULT '',
  tb_codtpbf INT DEFAULT 0,
  tb_destpbf VARCHAR(60) DEFAULT '',
  tb_flacconto VARCHAR(1) DEFAULT 'N',
  tb_flresocl VARCHAR(1) DEFAULT 'N',
  tb_resoclfor VARCHAR(1) DEFAULT 'N',
  tb_tlistin INT DEFAULT 0,
  tb_vcodcen INT DEFAULT 0,
  tb_coddivi INT DEFAULT 0,
  tb_new506 VARCHAR(1) DEFAULT 'N',
  tb_tcontro INT DEFAULT 0,
  tb_tmagazz INT DEFAULT 0,
  tb_tmagazz2 INT DEFAULT 0,
  tb_tcautra INT DEFAULT 0,
  tb_tcaumag INT DEFAULT 0,
  tb_tprofor VARCHAR(1) DEFAULT 'N',
  tb_tscorpo VARCHAR(1) DEFAULT 'N',
  tb_przbol VARCHAR(1) DEFAULT 'N',
  tb_splitpay VARCHAR(1) DEFAULT 'N'
);

-- VAT codes.
CREATE TABLE TABCIVA (
  codditt VARCHAR(12) DEFAULT '',
  tb_codciva INT DEFAULT 0,
  tb_desciva VARCHAR(60) DEFAULT '',
  tb_aliq DECIMAL(18,6) DEFAULT 0,
  tb_reparto INT DEFAULT 0
);

-- Warehouses.
CREATE TABLE TABMAGA (
  codditt VARCHAR(12) DEFAULT '',
  tb_codmaga INT DEFAULT 0,
  tb_desmaga VARCHAR(60) DEFAULT '',
  tb_codstab INT DEFAULT 0,
  tb_dubicaz VARCHAR(20) DEFAULT ''
);

-- Loading/unloading details of a document's header (till closing, receipt).
CREATE TABLE TESTMAGC (
  codditt VARCHAR(12) DEFAULT '',
  tm_tipork VARCHAR(1) DEFAULT '',
  tm_anno INT DEFAULT 0,
  tm_serie VARCHAR(3) DEFAULT ' ',
  tm_numdoc INT DEFAULT 0,
  tm_progchiu INT DEFAULT 0,
  tm_numsco INT DEFAULT 0,
  tm_datsco DATETIME,
  tm_orasco DECIMAL(18,6) DEFAULT 0,
  tm_codrepc VARCHAR(60) DEFAULT '',
  tm_codstab INT DEFAULT 0,
  tm_datpromo DATETIME,
  tm_orpromo DECIMAL(18,6) DEFAULT 0,
  tm_codtes INT DEFAULT 0,
  tm_pagato2v DECIMAL(18,6) DEFAULT 0,
  tm_pagato2cambio DECIMAL(18,6) DEFAULT 0,
  tm_pagato2valu INT DEFAULT 0,
  tm_retail VARCHAR(1) DEFAULT 'N',
  tm_ccontr_1 INT DEFAULT 0,
  tm_ccontr_2 INT DEFAULT 0,
  tm_ccontr_3 INT DEFAULT 0,
  tm_ccontr_4 INT DEFAULT 0,
  tm_ccontr_5 INT DEFAULT 0,
  tm_ccontr_6 INT DEFAULT 0,
  tm_ccontr_7 INT DEFAULT 0,
  tm_ccontr_8 INT DEFAULT 0,
  tm_ccontr_9 INT DEFAULT 0,
  tm_ccontr_10 INT DEFAULT 0,
  tm_ccontr_11 INT DEFAULT 0,
  tm_ccontr_12 INT DEFAULT 0,
  tm_ccontr_13 INT DEFAULT 0,
  tm_ccontr_14 INT DEFAULT 0,
  tm_ccontr_15 INT DEFAULT 0,
  tm_ccontr_16 INT DEFAULT 0,
  tm_ccontr_17 INT DEFAULT 0,
  tm_ccontr_18 INT DEFAULT 0,
  tm_ccontr_19 INT DEFAULT 0,
  tm_ccontr_20 INT DEFAULT 0,
  tm_impcont_1 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_2 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_3 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_4 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_5 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_6 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_7 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_8 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_9 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_10 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_11 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_12 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_13 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_14 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_15 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_16 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_17 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_18 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_19 DECIMAL(18,6) DEFAULT 0,
  tm_impcont_20 DECIMAL(18,6) DEFAULT 0
);

-- Customers, suppliers and accounts.
CREATE TABLE ANAGRA (
  codditt VARCHAR(12) DEFAULT '',
  an_conto INT DEFAULT 0,
  an_tipo VARCHAR(1) DEFAULT 'C',
  an_codmast VARCHAR(12) DEFAULT '',
  an_descr1 VARCHAR(60) DEFAULT '',
  an_descr2 VARCHAR(60) DEFAULT '',
  an_cognome VARCHAR(60) DEFAULT '',
  an_nome VARCHAR(60) DEFAULT '',
  an_privato VARCHAR(1) DEFAULT 'N',
  an_indir VARCHAR(60) DEFAULT '',
  an_cap VARCHAR(10) DEFAULT '',
  an_citta VARCHAR(60) DEFAULT '',
  an_prov VARCHAR(2) DEFAULT '',
  an_stato VARCHAR(3) DEFAULT '',
  an_codfis VARCHAR(20) DEFAULT '',
  an_pariva VARCHAR(20) DEFAULT '',
  an_telef VARCHAR(30) DEFAULT '',
  an_faxtlx VARCHAR(30) DEFAULT '',
  an_email VARCHAR(60) DEFAULT '',
  an_destin VARCHAR(60) DEFAULT '',
  an_blocco VARCHAR(1) DEFAULT 'N',
  an_codling INT DEFAULT 0,
  an_clascon INT DEFAULT 0,
  an_claprov INT DEFAULT 0,
  an_agcontrop INT DEFAULT 0,
  an_codntra INT DEFAULT 0,
  an_spinc VARCHAR(1) DEFAULT 'N',
  an_bolli VARCHAR(1) DEFAULT 'N',
  an_codese INT DEFAULT 0,
  an_numdic VARCHAR(20) DEFAULT '',
  an_scaddic DATETIME,
  an_porto VARCHAR(3) DEFAULT '',
  an_abi INT DEFAULT 0,
  an_cab INT DEFAULT 0,
  an_banc1 VARCHAR(60) DEFAULT '',
  an_banc2 VARCHAR(60) DEFAULT '',
  an_codbanc INT DEFAULT 0,
  an_codpag INT DEFAULT 0,
  an_agente INT DEFAULT 0,
  an_agente2 INT DEFAULT 0,
  an_acuradi VARCHAR(1) DEFAULT '',
  an_vett INT DEFAULT 0,
  an_vett2 INT DEFAULT 0,
  an_contfatt INT DEFAULT 0,
  an_listino INT DEFAULT 0,
  an_fido DECIMAL(18,6) DEFAULT 0,
  an_ultagg DATETIME
);

-- Delivery destinations of the customers.
CREATE TABLE DESTDIV (
  codditt VARCHAR(12) DEFAULT '',
  dd_conto INT DEFAULT 0,
  dd_coddest INT DEFAULT 0,
  dd_nomdest VARCHAR(60) DEFAULT '',
  dd_agente INT DEFAULT 0,
  dd_agente2 INT DEFAULT 0,
  dd_vett INT DEFAULT 0,
  dd_vett2 INT DEFAULT 0,
  dd_porto VARCHAR(3) DEFAULT '',
  dd_acuradi VARCHAR(1) DEFAULT '',
  dd_listino INT DEFAULT 0
);

-- The bill/invoice type of a customer for a document type.
CREATE TABLE CLITIPBF (
  codditt VARCHAR(12) DEFAULT '',
  tkt_conto INT DEFAULT 0,
  tkt_tipork VARCHAR(1) DEFAULT '',
  tkt_tipobf INT DEFAULT 0,
  tkt_codpaga INT DEFAULT 0
);

-- The series a workstation uses for a document type.
CREATE TABLE SERIEPC (
  codditt VARCHAR(12) DEFAULT '',
  sp_codrepc VARCHAR(60) DEFAULT '',
  sp_tipork VARCHAR(1) DEFAULT '',
  sp_serie VARCHAR(3) DEFAULT ' '
);

-- Return cases of a sale, numbered (pr_progr) by store (pr_codstab).
CREATE TABLE REPRATRESI (
  codditt VARCHAR(12) DEFAULT '',
  pr_progr INT DEFAULT 0,
  pr_tipork VARCHAR(1) DEFAULT '',
  pr_anno INT DEFAULT 0,
  pr_serie VARCHAR(3) DEFAULT ' ',
  pr_numdoc INT DEFAULT 0,
  pr_tiporeso VARCHAR(1) DEFAULT '',
  pr_cognome VARCHAR(60) DEFAULT '',
  pr_nome VARCHAR(60) DEFAULT '',
  pr_ragsoc VARCHAR(120) DEFAULT '',
  pr_indir VARCHAR(60) DEFAULT '',
  pr_cap VARCHAR(10) DEFAULT '',
  pr_citta VARCHAR(60) DEFAULT '',
  pr_prov VARCHAR(2) DEFAULT '',
  pr_codfis VARCHAR(20) DEFAULT '',
  pr_pariva VARCHAR(20) DEFAULT '',
  pr_telef VARCHAR(30) DEFAULT '',
  pr_fax VARCHAR(30) DEFAULT '',
  pr_email VARCHAR(60) DEFAULT '',
  pr_totpratica DECIMAL(18,6) DEFAULT 0,
  pr_codstab INT DEFAULT 0
);

CREATE TABLE TESTCOM (
  codditt VARCHAR(12) DEFAULT '',
  tc_tipork VARCHAR(255) DEFAULT '',
  tc_serie VARCHAR(255) DEFAULT '',
  tc_scorpo VARCHAR(255) DEFAULT 'N',
  tc_codrepc VARCHAR(255) DEFAULT '',
  tc_opnome VARCHAR(255) DEFAULT '',
  tc_opcreaz VARCHAR(255) DEFAULT '',
  tc_note VARCHAR(255) DEFAULT '',
  tc_riferim VARCHAR(255) DEFAULT '',
  tc_acuradi VARCHAR(255) DEFAULT '',
  tc_alfpar VARCHAR(255) DEFAULT '',
  tc_andescr1 VARCHAR(255) DEFAULT '',
  tc_andescr2 VARCHAR(255) DEFAULT '',
  tc_anindir VARCHAR(255) DEFAULT '',
  tc_ancap VARCHAR(255) DEFAULT '',
  tc_ancitta VARCHAR(255) DEFAULT '',
  tc_anprov VARCHAR(255) DEFAULT '',
  tc_ancodfis VARCHAR(255) DEFAULT '',
  tc_aspetto VARCHAR(255) DEFAULT '',
  tc_banc1 VARCHAR(255) DEFAULT '',
  tc_banc2 VARCHAR(255) DEFAULT '',
  tc_codcfam VARCHAR(255) DEFAULT '',
  tc_codport VARCHAR(255) DEFAULT '',
  tc_porto VARCHAR(255) DEFAULT '',
  tc_intra VARCHAR(255) DEFAULT '',
  tc_proforma VARCHAR(255) DEFAULT '',
  tc_retail VARCHAR(255) DEFAULT '',
  tc_soloasa VARCHAR(255) DEFAULT '',
  tc_subcommeca VARCHAR(255) DEFAULT '',
  tc_vistato VARCHAR(255) DEFAULT '',
  tc_flboll VARCHAR(255) DEFAULT '',
  tc_flspinc VARCHAR(255) DEFAULT '',
  tc_stampato VARCHAR(255) DEFAULT '',
  tc_tippaga_1 VARCHAR(255) DEFAULT '',
  tc_tippaga_2 VARCHAR(255) DEFAULT '',
  tc_tippaga_3 VARCHAR(255) DEFAULT '',
  tc_tippaga_4 VARCHAR(255) DEFAULT '',
  tc_tippaga_5 VARCHAR(255) DEFAULT '',
  tc_tippaga_6 VARCHAR(255) DEFAULT '',
  tc_tippaga_7 VARCHAR(255) DEFAULT '',
  tc_tippaga_8 VARCHAR(255) DEFAULT '',
  tc_anno INT DEFAULT 0,
  tc_numcom INT DEFAULT 0,
  tc_annotco INT DEFAULT 0,
  tc_codagen INT DEFAULT 0,
  tc_codagen2 INT DEFAULT 0,
  tc_coddest INT DEFAULT 0,
  tc_coddest2 INT DEFAULT 0,
  tc_codpaga INT DEFAULT 0,
  tc_codpaga2 INT DEFAULT 0,
  tc_conto INT DEFAULT 0,
  tc_conto2 INT DEFAULT 0,
  tc_contfatt INT DEFAULT 0,
  tc_codcli INT DEFAULT 0,
  tc_listino INT DEFAULT 0,
  tc_magaz INT DEFAULT 0,
  tc_magaz2 INT DEFAULT 0,
  tc_magimp INT DEFAULT 0,
  tc_causale INT DEFAULT 0,
  tc_caustra INT DEFAULT 0,
  tc_codcena INT DEFAULT 0,
  tc_coddivi INT DEFAULT 0,
  tc_codese INT DEFAULT 0,
  tc_codntra INT DEFAULT 0,
  tc_codrsta INT DEFAULT 0,
  tc_codstag INT DEFAULT 0,
  tc_codstab INT DEFAULT 0,
  tc_codtes INT DEFAULT 0,
  tc_commeca INT DEFAULT 0,
  tc_controp INT DEFAULT 0,
  tc_tipobf INT DEFAULT 0,
  tc_valuta INT DEFAULT 0,
  tc_vettor INT DEFAULT 0,
  tc_vettor2 INT DEFAULT 0,
  tc_codaspe INT DEFAULT 0,
  tc_abi INT DEFAULT 0,
  tc_cab INT DEFAULT 0,
  tc_codbanc INT DEFAULT 0,
  tc_annpar INT DEFAULT 0,
  tc_numpar INT DEFAULT 0,
  tc_ccambiati INT DEFAULT 0,
  tc_pagato2valu INT DEFAULT 0,
  tc_codiva_1 INT DEFAULT 0,
  tc_codiva_2 INT DEFAULT 0,
  tc_codiva_3 INT DEFAULT 0,
  tc_codiva_4 INT DEFAULT 0,
  tc_codiva_5 INT DEFAULT 0,
  tc_codiva_6 INT DEFAULT 0,
  tc_codiva_7 INT DEFAULT 0,
  tc_codiva_8 INT DEFAULT 0,
  tc_abbuono DECIMAL(18,6) DEFAULT 0,
  tc_bolli DECIMAL(18,6) DEFAULT 0,
  tc_impprov DECIMAL(18,6) DEFAULT 0,
  tc_pagato DECIMAL(18,6) DEFAULT 0,
  tc_pagato2 DECIMAL(18,6) DEFAULT 0,
  tc_pagato2v DECIMAL(18,6) DEFAULT 0,
  tc_pagato2cambio DECIMAL(18,6) DEFAULT 0,
  tc_peso DECIMAL(18,6) DEFAULT 0,
  tc_pesonetto DECIMAL(18,6) DEFAULT 0,
  tc_resto DECIMAL(18,6) DEFAULT 0,
  tc_scont1 DECIMAL(18,6) DEFAULT 0,
  tc_scont2 DECIMAL(18,6) DEFAULT 0,
  tc_scopag DECIMAL(18,6) DEFAULT 0,
  tc_speacc DECIMAL(18,6) DEFAULT 0,
  tc_speimb DECIMAL(18,6) DEFAULT 0,
  tc_speinc DECIMAL(18,6) DEFAULT 0,
  tc_totacceva DECIMAL(18,6) DEFAULT 0,
  tc_totcoll DECIMAL(18,6) DEFAULT 0,
  tc_totdoc DECIMAL(18,6) DEFAULT 0,
  tc_totlordo DECIMAL(18,6) DEFAULT 0,
  tc_totmerce DECIMAL(18,6) DEFAULT 0,
  tc_totomag DECIMAL(18,6) DEFAULT 0,
  tc_totprov DECIMAL(18,6) DEFAULT 0,
  tc_totprov2 DECIMAL(18,6) DEFAULT 0,
  tc_oriniz DECIMAL(18,6) DEFAULT 0,
  tc_orpromo DECIMAL(18,6) DEFAULT 0,
  tc_orcreaz DECIMAL(18,6) DEFAULT 0,
  tc_imponib_1 DECIMAL(18,6) DEFAULT 0,
  tc_imponib_2 DECIMAL(18,6) DEFAULT 0,
  tc_imponib_3 DECIMAL(18,6) DEFAULT 0,
  tc_imponib_4 DECIMAL(18,6) DEFAULT 0,
  tc_imponib_5 DECIMAL(18,6) DEFAULT 0,
  tc_imponib_6 DECIMAL(18,6) DEFAULT 0,
  tc_imponib_7 DECIMAL(18,6) DEFAULT 0,
  tc_imponib_8 DECIMAL(18,6) DEFAULT 0,
  tc_imposta_1 DECIMAL(18,6) DEFAULT 0,
  tc_imposta_2 DECIMAL(18,6) DEFAULT 0,
  tc_imposta_3 DECIMAL(18,6) DEFAULT 0,
  tc_imposta_4 DECIMAL(18,6) DEFAULT 0,
  tc_imposta_5 DECIMAL(18,6) DEFAULT 0,
  tc_imposta_6 DECIMAL(18,6) DEFAULT 0,
  tc_imposta_7 DECIMAL(18,6) DEFAULT 0,
  tc_imposta_8 DECIMAL(18,6) DEFAULT 0,
  tc_impsca_1 DECIMAL(18,6) DEFAULT 0,
  tc_impsca_2 DECIMAL(18,6) DEFAULT 0,
  tc_impsca_3 DECIMAL(18,6) DEFAULT 0,
  tc_impsca_4 DECIMAL(18,6) DEFAULT 0,
  tc_impsca_5 DECIMAL(18,6) DEFAULT 0,
  tc_impsca_6 DECIMAL(18,6) DEFAULT 0,
  tc_impsca_7 DECIMAL(18,6) DEFAULT 0,
  tc_impsca_8 DECIMAL(18,6) DEFAULT 0,
  tc_datcom DATETIME,
  tc_datdoc DATETIME,
  tc_dtcomiva DATETIME,
  tc_dtiniz DATETIME,
  tc_datcons DATETIME,
  tc_datpar DATETIME,
  tc_datpromo DATETIME,
  tc_datcreaz DATETIME,
  tc_datapag DATETIME,
  tc_datapag2 DATETIME,
  tc_ultagg DATETIME,
  tc_datsca_1 DATETIME,
  tc_datsca_2 DATETIME,
  tc_datsca_3 DATETIME,
  tc_datsca_4 DATETIME,
  tc_datsca_5 DATETIME,
  tc_datsca_6 DATETIME,
  tc_datsca_7 DATETIME,
  tc_datsca_8 DATETIME
);

CREATE TABLE MOVCOM (
  codditt VARCHAR(12) DEFAULT '',
  mc_tipork VARCHAR(255) DEFAULT '',
  mc_serie VARCHAR(255) DEFAULT '',
  mc_codart VARCHAR(255) DEFAULT '',
  mc_descr VARCHAR(255) DEFAULT '',
  mc_desint VARCHAR(255) DEFAULT '',
  mc_note VARCHAR(255) DEFAULT '',
  mc_opnome VARCHAR(255) DEFAULT '',
  mc_codrepc VARCHAR(255) DEFAULT '',
  mc_flkit VARCHAR(255) DEFAULT '',
  mc_flprov1mod VARCHAR(255) DEFAULT '',
  mc_flprov2mod VARCHAR(255) DEFAULT '',
  mc_flprzmod VARCHAR(255) DEFAULT '',
  mc_flprznet VARCHAR(255) DEFAULT '',
  mc_flsc1mod VARCHAR(255) DEFAULT '',
  mc_flsc2mod VARCHAR(255) DEFAULT '',
  mc_flsc3mod VARCHAR(255) DEFAULT '',
  mc_flsc4mod VARCHAR(255) DEFAULT '',
  mc_flsc5mod VARCHAR(255) DEFAULT '',
  mc_flsc6mod VARCHAR(255) DEFAULT '',
  mc_flstat VARCHAR(255) DEFAULT '',
  mc_matric VARCHAR(255) DEFAULT '',
  mc_nmatric VARCHAR(255) DEFAULT '',
  mc_stasino VARCHAR(255) DEFAULT 'S',
  mc_tctaglia VARCHAR(255) DEFAULT '',
  mc_tiporiga VARCHAR(255) DEFAULT 'N',
  mc_ubicaz VARCHAR(255) DEFAULT '',
  mc_ump VARCHAR(255) DEFAULT '',
  mc_umprz VARCHAR(255) DEFAULT '',
  mc_unmis VARCHAR(255) DEFAULT '',
  mc_actipo VARCHAR(255) DEFAULT '',
  mc_acserie VARCHAR(255) DEFAULT '',
  mc_orserie VARCHAR(255) DEFAULT '',
  mc_ortipo VARCHAR(255) DEFAULT '',
  mc_codcfam VARCHAR(255) DEFAULT '',
  mc_codnomc VARCHAR(255) DEFAULT '',
  mc_subcommeca VARCHAR(255) DEFAULT '',
  mc_salcon VARCHAR(255) DEFAULT '',
  mc_proorig VARCHAR(255) DEFAULT '',
  mc_anno INT DEFAULT 0,
  mc_numcom INT DEFAULT 0,
  mc_riga INT DEFAULT 0,
  mc_causale INT DEFAULT 0,
  mc_causale2 INT DEFAULT 0,
  mc_codcena INT DEFAULT 0,
  mc_coddivi INT DEFAULT 0,
  mc_codiva INT DEFAULT 0,
  mc_codtpro INT DEFAULT 0,
  mc_commeca INT DEFAULT 0,
  mc_controp INT DEFAULT 0,
  mc_contocontr INT DEFAULT 0,
  mc_fase INT DEFAULT 0,
  mc_magaz INT DEFAULT 0,
  mc_magaz2 INT DEFAULT 0,
  mc_ktriga INT DEFAULT 0,
  mc_oranno INT DEFAULT 0,
  mc_ornum INT DEFAULT 0,
  mc_orriga INT DEFAULT 0,
  mc_acanno INT DEFAULT 0,
  mc_acnum INT DEFAULT 0,
  mc_codclie INT DEFAULT 0,
  mc_lotto INT DEFAULT 0,
  mc_tcindtagl INT DEFAULT 0,
  mc_codrepr1 INT DEFAULT 0,
  mc_codrepr2 INT DEFAULT 0,
  mc_codrepr3 INT DEFAULT 0,
  mc_codrepr4 INT DEFAULT 0,
  mc_codrepr5 INT DEFAULT 0,
  mc_codrepr6 INT DEFAULT 0,
  mc_codrepr1out INT DEFAULT 0,
  mc_codrepr2out INT DEFAULT 0,
  mc_codrepr3out INT DEFAULT 0,
  mc_codrepr4out INT DEFAULT 0,
  mc_codrepr5out INT DEFAULT 0,
  mc_codrepr6out INT DEFAULT 0,
  mc_colli DECIMAL(18,6) DEFAULT 0,
  mc_misura1 DECIMAL(18,6) DEFAULT 0,
  mc_misura2 DECIMAL(18,6) DEFAULT 0,
  mc_misura3 DECIMAL(18,6) DEFAULT 0,
  mc_percvst DECIMAL(18,6) DEFAULT 0,
  mc_perqta DECIMAL(18,6) DEFAULT 1,
  mc_prelist DECIMAL(18,6) DEFAULT 0,
  mc_preziva DECIMAL(18,6) DEFAULT 0,
  mc_prezzo DECIMAL(18,6) DEFAULT 0,
  mc_provv DECIMAL(18,6) DEFAULT 0,
  mc_provv2 DECIMAL(18,6) DEFAULT 0,
  mc_przp DECIMAL(18,6) DEFAULT 0,
  mc_przpiva DECIMAL(18,6) DEFAULT 0,
  mc_qtap DECIMAL(18,6) DEFAULT 0,
  mc_quant DECIMAL(18,6) DEFAULT 0,
  mc_scont1 DECIMAL(18,6) DEFAULT 0,
  mc_scont2 DECIMAL(18,6) DEFAULT 0,
  mc_scont3 DECIMAL(18,6) DEFAULT 0,
  mc_scont4 DECIMAL(18,6) DEFAULT 0,
  mc_scont5 DECIMAL(18,6) DEFAULT 0,
  mc_scont6 DECIMAL(18,6) DEFAULT 0,
  mc_scontp DECIMAL(18,6) DEFAULT 0,
  mc_scontv DECIMAL(18,6) DEFAULT 0,
  mc_valore DECIMAL(18,6) DEFAULT 0,
  mc_valstat DECIMAL(18,6) DEFAULT 0,
  mc_vprovv DECIMAL(18,6) DEFAULT 0,
  mc_vprovv2 DECIMAL(18,6) DEFAULT 0,
  mc_massakg DECIMAL(18,6) DEFAULT 0,
  mc_massaum2 DECIMAL(18,6) DEFAULT 0,
  mc_ricimp DECIMAL(18,6) DEFAULT 0,
  mc_qtadisimp DECIMAL(18,6) DEFAULT 0,
  mc_valdisimp DECIMAL(18,6) DEFAULT 0,
  mc_coldisimp DECIMAL(18,6) DEFAULT 0,
  mc_prov1percdiff DECIMAL(18,6) DEFAULT 0,
  mc_prov2percdiff DECIMAL(18,6) DEFAULT 0,
  mc_scpercdiff DECIMAL(18,6) DEFAULT 0,
  mc_datcons DATETIME,
  mc_datini DATETIME,
  mc_datfin DATETIME,
  mc_ultagg DATETIME
);

CREATE TABLE TESTMAG (
  codditt VARCHAR(12) DEFAULT '',
  tm_tipork VARCHAR(255) DEFAULT '',
  tm_serie VARCHAR(255) DEFAULT '',
  tm_scorpo VARCHAR(255) DEFAULT '',
  tm_opnome VARCHAR(255) DEFAULT '',
  tm_opcreaz VARCHAR(255) DEFAULT '',
  tm_note VARCHAR(255) DEFAULT '',
  tm_riferim VARCHAR(255) DEFAULT '',
  tm_acuradi VARCHAR(255) DEFAULT '',
  tm_alfpar VARCHAR(255) DEFAULT '',
  tm_andescr1 VARCHAR(255) DEFAULT '',
  tm_andescr2 VARCHAR(255) DEFAULT '',
  tm_anindir VARCHAR(255) DEFAULT '',
  tm_ancap VARCHAR(255) DEFAULT '',
  tm_ancitta VARCHAR(255) DEFAULT '',
  tm_anprov VARCHAR(255) DEFAULT '',
  tm_ancodfis VARCHAR(255) DEFAULT '',
  tm_aspetto VARCHAR(255) DEFAULT '',
  tm_banc1 VARCHAR(255) DEFAULT '',
  tm_banc2 VARCHAR(255) DEFAULT '',
  tm_codcfam VARCHAR(255) DEFAULT '',
  tm_codport VARCHAR(255) DEFAULT '',
  tm_porto VARCHAR(255) DEFAULT '',
  tm_intra VARCHAR(255) DEFAULT '',
  tm_proforma VARCHAR(255) DEFAULT '',
  tm_soloasa VARCHAR(255) DEFAULT '',
  tm_subcommeca VARCHAR(255) DEFAULT '',
  tm_vistato VARCHAR(255) DEFAULT '',
  tm_flboll VARCHAR(255) DEFAULT '',
  tm_flspinc VARCHAR(255) DEFAULT '',
  tm_stampato VARCHAR(255) DEFAULT '',
  tm_tippaga_1 VARCHAR(255) DEFAULT '',
  tm_tippaga_2 VARCHAR(255) DEFAULT '',
  tm_tippaga_3 VARCHAR(255) DEFAULT '',
  tm_tippaga_4 VARCHAR(255) DEFAULT '',
  tm_tippaga_5 VARCHAR(255) DEFAULT '',
  tm_tippaga_6 VARCHAR(255) DEFAULT '',
  tm_tippaga_7 VARCHAR(255) DEFAULT '',
  tm_tippaga_8 VARCHAR(255) DEFAULT '',
  tm_anno INT DEFAULT 0,
  tm_numdoc INT DEFAULT 0,
  tm_annotco INT DEFAULT 0,
  tm_codagen INT DEFAULT 0,
  tm_codagen2 INT DEFAULT 0,
  tm_coddest INT DEFAULT 0,
  tm_coddest2 INT DEFAULT 0,
  tm_codpaga INT DEFAULT 0,
  tm_codpaga2 INT DEFAULT 0,
  tm_conto INT DEFAULT 0,
  tm_conto2 INT DEFAULT 0,
  tm_contfatt INT DEFAULT 0,
  tm_codcli INT DEFAULT 0,
  tm_listino INT DEFAULT 0,
  tm_magaz INT DEFAULT 0,
  tm_magaz2 INT DEFAULT 0,
  tm_magimp INT DEFAULT 0,
  tm_causale INT DEFAULT 0,
  tm_caustra INT DEFAULT 0,
  tm_codcena INT DEFAULT 0,
  tm_coddivi INT DEFAULT 0,
  tm_codese INT DEFAULT 0,
  tm_codntra INT DEFAULT 0,
  tm_codrsta INT DEFAULT 0,
  tm_codstag INT DEFAULT 0,
  tm_commeca INT DEFAULT 0,
  tm_controp INT DEFAULT 0,
  tm_tipobf INT DEFAULT 0,
  tm_valuta INT DEFAULT 0,
  tm_vettor INT DEFAULT 0,
  tm_vettor2 INT DEFAULT 0,
  tm_codaspe INT DEFAULT 0,
  tm_abi INT DEFAULT 0,
  tm_cab INT DEFAULT 0,
  tm_codbanc INT DEFAULT 0,
  tm_annpar INT DEFAULT 0,
  tm_numpar INT DEFAULT 0,
  tm_ccambiati INT DEFAULT 0,
  tm_codiva_1 INT DEFAULT 0,
  tm_codiva_2 INT DEFAULT 0,
  tm_codiva_3 INT DEFAULT 0,
  tm_codiva_4 INT DEFAULT 0,
  tm_codiva_5 INT DEFAULT 0,
  tm_codiva_6 INT DEFAULT 0,
  tm_codiva_7 INT DEFAULT 0,
  tm_codiva_8 INT DEFAULT 0,
  tm_abbuono DECIMAL(18,6) DEFAULT 0,
  tm_bolli DECIMAL(18,6) DEFAULT 0,
  tm_impprov DECIMAL(18,6) DEFAULT 0,
  tm_pagato DECIMAL(18,6) DEFAULT 0,
  tm_pagato2 DECIMAL(18,6) DEFAULT 0,
  tm_peso DECIMAL(18,6) DEFAULT 0,
  tm_pesonetto DECIMAL(18,6) DEFAULT 0,
  tm_resto DECIMAL(18,6) DEFAULT 0,
  tm_scont1 DECIMAL(18,6) DEFAULT 0,
  tm_scont2 DECIMAL(18,6) DEFAULT 0,
  tm_scopag DECIMAL(18,6) DEFAULT 0,
  tm_speacc DECIMAL(18,6) DEFAULT 0,
  tm_speimb DECIMAL(18,6) DEFAULT 0,
  tm_speinc DECIMAL(18,6) DEFAULT 0,
  tm_totacceva DECIMAL(18,6) DEFAULT 0,
  tm_totcoll DECIMAL(18,6) DEFAULT 0,
  tm_totdoc DECIMAL(18,6) DEFAULT 0,
  tm_totlordo DECIMAL(18,6) DEFAULT 0,
  tm_totmerce DECIMAL(18,6) DEFAULT 0,
  tm_totomag DECIMAL(18,6) DEFAULT 0,
  tm_totprov DECIMAL(18,6) DEFAULT 0,
  tm_totprov2 DECIMAL(18,6) DEFAULT 0,
  tm_oriniz DECIMAL(18,6) DEFAULT 0,
  tm_orcreaz DECIMAL(18,6) DEFAULT 0,
  tm_imponib_1 DECIMAL(18,6) DEFAULT 0,
  tm_imponib_2 DECIMAL(18,6) DEFAULT 0,
  tm_imponib_3 DECIMAL(18,6) DEFAULT 0,
  tm_imponib_4 DECIMAL(18,6) DEFAULT 0,
  tm_imponib_5 DECIMAL(18,6) DEFAULT 0,
  tm_imponib_6 DECIMAL(18,6) DEFAULT 0,
  tm_imponib_7 DECIMAL(18,6) DEFAULT 0,
  tm_imponib_8 DECIMAL(18,6) DEFAULT 0,
  tm_imposta_1 DECIMAL(18,6) DEFAULT 0,
  tm_imposta_2 DECIMAL(18,6) DEFAULT 0,
  tm_imposta_3 DECIMAL(18,6) DEFAULT 0,
  tm_imposta_4 DECIMAL(18,6) DEFAULT 0,
  tm_imposta_5 DECIMAL(18,6) DEFAULT 0,
  tm_imposta_6 DECIMAL(18,6) DEFAULT 0,
  tm_imposta_7 DECIMAL(18,6) DEFAULT 0,
  tm_imposta_8 DECIMAL(18,6) DEFAULT 0,
  tm_impsca_1 DECIMAL(18,6) DEFAULT 0,
  tm_impsca_2 DECIMAL(18,6) DEFAULT 0,
  tm_impsca_3 DECIMAL(18,6) DEFAULT 0,
  tm_impsca_4 DECIMAL(18,6) DEFAULT 0,
  tm_impsca_5 DECIMAL(18,6) DEFAULT 0,
  tm_impsca_6 DECIMAL(18,6) DEFAULT 0,
  tm_impsca_7 DECIMAL(18,6) DEFAULT 0,
  tm_impsca_8 DECIMAL(18,6) DEFAULT 0,
  tm_datdoc DATETIME,
  tm_dtcomiva DATETIME,
  tm_dtiniz DATETIME,
  tm_datpar DATETIME,
  tm_datcreaz DATETIME,
  tm_datapag DATETIME,
  tm_datapag2 DATETIME,
  tm_ultagg DATETIME,
  tm_datsca_1 DATETIME,
  tm_datsca_2 DATETIME,
  tm_datsca_3 DATETIME,
  tm_datsca_4 DATETIME,
  tm_datsca_5 DATETIME,
  tm_datsca_6 DATETIME,
  tm_datsca_7 DATETIME,
  tm_datsca_8 DATETIME
);

CREATE TABLE MOVMAG (
  codditt VARCHAR(12) DEFAULT '',
  mm_tipork VARCHAR(255) DEFAULT '',
  mm_serie VARCHAR(255) DEFAULT '',
  mm_codart VARCHAR(255) DEFAULT '',
  mm_descr VARCHAR(255) DEFAULT '',
  mm_desint VARCHAR(255) DEFAULT '',
  mm_note VARCHAR(255) DEFAULT '',
  mm_opnome VARCHAR(255) DEFAULT '',
  mm_codrepc VARCHAR(255) DEFAULT '',
  mm_flkit VARCHAR(255) DEFAULT '',
  mm_flprov1mod VARCHAR(255) DEFAULT '',
  mm_flprov2mod VARCHAR(255) DEFAULT '',
  mm_flprzmod VARCHAR(255) DEFAULT '',
  mm_flprznet VARCHAR(255) DEFAULT '',
  mm_flsc1mod VARCHAR(255) DEFAULT '',
  mm_flsc2mod VARCHAR(255) DEFAULT '',
  mm_flsc3mod VARCHAR(255) DEFAULT '',
  mm_flsc4mod VARCHAR(255) DEFAULT '',
  mm_flsc5mod VARCHAR(255) DEFAULT '',
  mm_flsc6mod VARCHAR(255) DEFAULT '',
  mm_flstat VARCHAR(255) DEFAULT '',
  mm_matric VARCHAR(255) DEFAULT '',
  mm_nmatric VARCHAR(255) DEFAULT '',
  mm_stasino VARCHAR(255) DEFAULT 'S',
  mm_tctaglia VARCHAR(255) DEFAULT '',
  mm_tiporiga VARCHAR(255) DEFAULT 'N',
  mm_ubicaz VARCHAR(255) DEFAULT '',
  mm_ump VARCHAR(255) DEFAULT '',
  mm_umprz VARCHAR(255) DEFAULT '',
  mm_unmis VARCHAR(255) DEFAULT '',
  mm_actipo VARCHAR(255) DEFAULT '',
  mm_acserie VARCHAR(255) DEFAULT '',
  mm_orserie VARCHAR(255) DEFAULT '',
  mm_ortipo VARCHAR(255) DEFAULT '',
  mm_codcfam VARCHAR(255) DEFAULT '',
  mm_codnomc VARCHAR(255) DEFAULT '',
  mm_subcommeca VARCHAR(255) DEFAULT '',
  mm_salcon VARCHAR(255) DEFAULT '',
  mm_proorig VARCHAR(255) DEFAULT '',
  mm_anno INT DEFAULT 0,
  mm_numdoc INT DEFAULT 0,
  mm_riga INT DEFAULT 0,
  mm_causale INT DEFAULT 0,
  mm_causale2 INT DEFAULT 0,
  mm_codcena INT DEFAULT 0,
  mm_coddivi INT DEFAULT 0,
  mm_codiva INT DEFAULT 0,
  mm_codtpro INT DEFAULT 0,
  mm_commeca INT DEFAULT 0,
  mm_controp INT DEFAULT 0,
  mm_contocontr INT DEFAULT 0,
  mm_fase INT DEFAULT 0,
  mm_magaz INT DEFAULT 0,
  mm_magaz2 INT DEFAULT 0,
  mm_ktriga INT DEFAULT 0,
  mm_oranno INT DEFAULT 0,
  mm_ornum INT DEFAULT 0,
  mm_orriga INT DEFAULT 0,
  mm_acanno INT DEFAULT 0,
  mm_acnum INT DEFAULT 0,
  mm_codclie INT DEFAULT 0,
  mm_lotto INT DEFAULT 0,
  mm_tcindtagl INT DEFAULT 0,
  mm_codrepr1 INT DEFAULT 0,
  mm_codrepr2 INT DEFAULT 0,
  mm_codrepr3 INT DEFAULT 0,
  mm_codrepr4 INT DEFAULT 0,
  mm_codrepr5 INT DEFAULT 0,
  mm_codrepr6 INT DEFAULT 0,
  mm_codrepr1out INT DEFAULT 0,
  mm_codrepr2out INT DEFAULT 0,
  mm_codrepr3out INT DEFAULT 0,
  mm_codrepr4out INT DEFAULT 0,
  mm_codrepr5out INT DEFAULT 0,
  mm_codrepr6out INT DEFAULT 0,
  mm_colli DECIMAL(18,6) DEFAULT 0,
  mm_misura1 DECIMAL(18,6) DEFAULT 0,
  mm_misura2 DECIMAL(18,6) DEFAULT 0,
  mm_misura3 DECIMAL(18,6) DEFAULT 0,
  mm_percvst DECIMAL(18,6) DEFAULT 0,
  mm_perqta DECIMAL(18,6) DEFAULT 1,
  mm_prelist DECIMAL(18,6) DEFAULT 0,
  mm_preziva DECIMAL(18,6) DEFAULT 0,
  mm_prezzo DECIMAL(18,6) DEFAULT 0,
  mm_provv DECIMAL(18,6) DEFAULT 0,
  mm_provv2 DECIMAL(18,6) DEFAULT 0,
  mm_przp DECIMAL(18,6) DEFAULT 0,
  mm_przpiva DECIMAL(18,6) DEFAULT 0,
  mm_qtap DECIMAL(18,6) DEFAULT 0,
  mm_quant DECIMAL(18,6) DEFAULT 0,
  mm_scont1 DECIMAL(18,6) DEFAULT 0,
  mm_scont2 DECIMAL(18,6) DEFAULT 0,
  mm_scont3 DECIMAL(18,6) DEFAULT 0,
  mm_scont4 DECIMAL(18,6) DEFAULT 0,
  mm_scont5 DECIMAL(18,6) DEFAULT 0,
  mm_scont6 DECIMAL(18,6) DEFAULT 0,
  mm_scontp DECIMAL(18,6) DEFAULT 0,
  mm_scontv DECIMAL(18,6) DEFAULT 0,
  mm_valore DECIMAL(18,6) DEFAULT 0,
  mm_valstat DECIMAL(18,6) DEFAULT 0,
  mm_vprovv DECIMAL(18,6) DEFAULT 0,
  mm_vprovv2 DECIMAL(18,6) DEFAULT 0,
  mm_massakg DECIMAL(18,6) DEFAULT 0,
  mm_massaum2 DECIMAL(18,6) DEFAULT 0,
  mm_ricimp DECIMAL(18,6) DEFAULT 0,
  mm_qtadisimp DECIMAL(18,6) DEFAULT 0,
  mm_valdisimp DECIMAL(18,6) DEFAULT 0,
  mm_coldisimp DECIMAL(18,6) DEFAULT 0,
  mm_prov1percdiff DECIMAL(18,6) DEFAULT 0,
  mm_prov2percdiff DECIMAL(18,6) DEFAULT 0,
  mm_scpercdiff DECIMAL(18,6) DEFAULT 0,
  mm_datcons DATETIME,
  mm_datini DATETIME,
  mm_datfin DATETIME,
  mm_ultagg DATETIME
);

CREATE TABLE TESTORD (
  codditt VARCHAR(12) DEFAULT '',
  td_tipork VARCHAR(255) DEFAULT '',
  td_serie VARCHAR(255) DEFAULT '',
  td_scorpo VARCHAR(255) DEFAULT '',
  td_codrepc VARCHAR(255) DEFAULT '',
  td_opnome VARCHAR(255) DEFAULT '',
  td_opcreaz VARCHAR(255) DEFAULT '',
  td_note VARCHAR(255) DEFAULT '',
  td_riferim VARCHAR(255) DEFAULT '',
  td_acuradi VARCHAR(255) DEFAULT '',
  td_alfpar VARCHAR(255) DEFAULT '',
  td_anprov VARCHAR(255) DEFAULT '',
  td_aspetto VARCHAR(255) DEFAULT '',
  td_banc1 VARCHAR(255) DEFAULT '',
  td_banc2 VARCHAR(255) DEFAULT '',
  td_codcfam VARCHAR(255) DEFAULT '',
  td_porto VARCHAR(255) DEFAULT '',
  td_intra VARCHAR(255) DEFAULT '',
  td_proforma VARCHAR(255) DEFAULT '',
  td_retail VARCHAR(255) DEFAULT '',
  td_soloasa VARCHAR(255) DEFAULT '',
  td_subcommeca VARCHAR(255) DEFAULT '',
  td_flboll VARCHAR(255) DEFAULT '',
  td_flspinc VARCHAR(255) DEFAULT '',
  td_stampato VARCHAR(255) DEFAULT '',
  td_tippaga_1 VARCHAR(255) DEFAULT '',
  td_tippaga_2 VARCHAR(255) DEFAULT '',
  td_tippaga_3 VARCHAR(255) DEFAULT '',
  td_tippaga_4 VARCHAR(255) DEFAULT '',
  td_tippaga_5 VARCHAR(255) DEFAULT '',
  td_tippaga_6 VARCHAR(255) DEFAULT '',
  td_tippaga_7 VARCHAR(255) DEFAULT '',
  td_tippaga_8 VARCHAR(255) DEFAULT '',
  td_anno INT DEFAULT 0,
  td_numord INT DEFAULT 0,
  td_annotco INT DEFAULT 0,
  td_codagen INT DEFAULT 0,
  td_codagen2 INT DEFAULT 0,
  td_coddest INT DEFAULT 0,
  td_coddest2 INT DEFAULT 0,
  td_codpaga INT DEFAULT 0,
  td_codpaga2 INT DEFAULT 0,
  td_conto INT DEFAULT 0,
  td_conto2 INT DEFAULT 0,
  td_contfatt INT DEFAULT 0,
  td_codcli INT DEFAULT 0,
  td_listino INT DEFAULT 0,
  td_magaz INT DEFAULT 0,
  td_magaz2 INT DEFAULT 0,
  td_magimp INT DEFAULT 0,
  td_caustra INT DEFAULT 0,
  td_codcena INT DEFAULT 0,
  td_coddivi INT DEFAULT 0,
  td_codese INT DEFAULT 0,
  td_codstag INT DEFAULT 0,
  td_codstab INT DEFAULT 0,
  td_codtes INT DEFAULT 0,
  td_commeca INT DEFAULT 0,
  td_controp INT DEFAULT 0,
  td_tipobf INT DEFAULT 0,
  td_valuta INT DEFAULT 0,
  td_vettor INT DEFAULT 0,
  td_vettor2 INT DEFAULT 0,
  td_codaspe INT DEFAULT 0,
  td_abi INT DEFAULT 0,
  td_cab INT DEFAULT 0,
  td_codbanc INT DEFAULT 0,
  td_annpar INT DEFAULT 0,
  td_numpar INT DEFAULT 0,
  td_ccambiati INT DEFAULT 0,
  td_pagato2valu INT DEFAULT 0,
  td_codiva_1 INT DEFAULT 0,
  td_codiva_2 INT DEFAULT 0,
  td_codiva_3 INT DEFAULT 0,
  td_codiva_4 INT DEFAULT 0,
  td_codiva_5 INT DEFAULT 0,
  td_codiva_6 INT DEFAULT 0,
  td_codiva_7 INT DEFAULT 0,
  td_codiva_8 INT DEFAULT 0,
  td_abbuono DECIMAL(18,6) DEFAULT 0,
  td_bolli DECIMAL(18,6) DEFAULT 0,
  td_impprov DECIMAL(18,6) DEFAULT 0,
  td_pagato DECIMAL(18,6) DEFAULT 0,
  td_pagato2 DECIMAL(18,6) DEFAULT 0,
  td_pagato2v DECIMAL(18,6) DEFAULT 0,
  td_pagato2cambio DECIMAL(18,6) DEFAULT 0,
  td_peso DECIMAL(18,6) DEFAULT 0,
  td_pesonetto DECIMAL(18,6) DEFAULT 0,
  td_resto DECIMAL(18,6) DEFAULT 0,
  td_scont1 DECIMAL(18,6) DEFAULT 0,
  td_scont2 DECIMAL(18,6) DEFAULT 0,
  td_scopag DECIMAL(18,6) DEFAULT 0,
  td_speacc DECIMAL(18,6) DEFAULT 0,
  td_speimb DECIMAL(18,6) DEFAULT 0,
  td_speinc DECIMAL(18,6) DEFAULT 0,
  td_totacceva DECIMAL(18,6) DEFAULT 0,
  td_totcoll DECIMAL(18,6) DEFAULT 0,
  td_totdoc DECIMAL(18,6) DEFAULT 0,
  td_totlordo DECIMAL(18,6) DEFAULT 0,
  td_totmerce DECIMAL(18,6) DEFAULT 0,
  td_totomag DECIMAL(18,6) DEFAULT 0,
  td_totprov DECIMAL(18,6) DEFAULT 0,
  td_totprov2 DECIMAL(18,6) DEFAULT 0,
  td_oriniz DECIMAL(18,6) DEFAULT 0,
  td_orpromo DECIMAL(18,6) DEFAULT 0,
  td_orcreaz DECIMAL(18,6) DEFAULT 0,
  td_imponib_1 DECIMAL(18,6) DEFAULT 0,
  td_imponib_2 DECIMAL(18,6) DEFAULT 0,
  td_imponib_3 DECIMAL(18,6) DEFAULT 0,
  td_imponib_4 DECIMAL(18,6) DEFAULT 0,
  td_imponib_5 DECIMAL(18,6) DEFAULT 0,
  td_imponib_6 DECIMAL(18,6) DEFAULT 0,
  td_imponib_7 DECIMAL(18,6) DEFAULT 0,
  td_imponib_8 DECIMAL(18,6) DEFAULT 0,
  td_imposta_1 DECIMAL(18,6) DEFAULT 0,
  td_imposta_2 DECIMAL(18,6) DEFAULT 0,
  td_imposta_3 DECIMAL(18,6) DEFAULT 0,
  td_imposta_4 DECIMAL(18,6) DEFAULT 0,
  td_imposta_5 DECIMAL(18,6) DEFAULT 0,
  td_imposta_6 DECIMAL(18,6) DEFAULT 0,
  td_imposta_7 DECIMAL(18,6) DEFAULT 0,
  td_imposta_8 DECIMAL(18,6) DEFAULT 0,
  td_impsca_1 DECIMAL(18,6) DEFAULT 0,
  td_impsca_2 DECIMAL(18,6) DEFAULT 0,
  td_impsca_3 DECIMAL(18,6) DEFAULT 0,
  td_impsca_4 DECIMAL(18,6) DEFAULT 0,
  td_impsca_5 DECIMAL(18,6) DEFAULT 0,
  td_impsca_6 DECIMAL(18,6) DEFAULT 0,
  td_impsca_7 DECIMAL(18,6) DEFAULT 0,
  td_impsca_8 DECIMAL(18,6) DEFAULT 0,
  td_datord DATETIME,
  td_dtcomiva DATETIME,
  td_dtiniz DATETIME,
  td_datcons DATETIME,
  td_datpar DATETIME,
  td_datpromo DATETIME,
  td_datcreaz DATETIME,
  td_datapag DATETIME,
  td_datapag2 DATETIME,
  td_ultagg DATETIME,
  td_datsca_1 DATETIME,
  td_datsca_2 DATETIME,
  td_datsca_3 DATETIME,
  td_datsca_4 DATETIME,
  td_datsca_5 DATETIME,
  td_datsca_6 DATETIME,
  td_datsca_7 DATETIME,
  td_datsca_8 DATETIME
);

CREATE TABLE MOVORD (
  codditt VARCHAR(12) DEFAULT '',
  mo_tipork VARCHAR(255) DEFAULT '',
  mo_serie VARCHAR(255) DEFAULT '',
  mo_codart VARCHAR(255) DEFAULT '',
  mo_descr VARCHAR(255) DEFAULT '',
  mo_desint VARCHAR(255) DEFAULT '',
  mo_note VARCHAR(255) DEFAULT '',
  mo_opnome VARCHAR(255) DEFAULT '',
  mo_codrepc VARCHAR(255) DEFAULT '',
  mo_flkit VARCHAR(255) DEFAULT '',
  mo_flprov1mod VARCHAR(255) DEFAULT '',
  mo_flprov2mod VARCHAR(255) DEFAULT '',
  mo_flprzmod VARCHAR(255) DEFAULT '',
  mo_flprznet VARCHAR(255) DEFAULT '',
  mo_flsc1mod VARCHAR(255) DEFAULT '',
  mo_flsc2mod VARCHAR(255) DEFAULT '',
  mo_flsc3mod VARCHAR(255) DEFAULT '',
  mo_flsc4mod VARCHAR(255) DEFAULT '',
  mo_flsc5mod VARCHAR(255) DEFAULT '',
  mo_flsc6mod VARCHAR(255) DEFAULT '',
  mo_matric VARCHAR(255) DEFAULT '',
  mo_stasino VARCHAR(255) DEFAULT 'S',
  mo_tctaglia VARCHAR(255) DEFAULT '',
  mo_tiporiga VARCHAR(255) DEFAULT 'N',
  mo_ubicaz VARCHAR(255) DEFAULT '',
  mo_ump VARCHAR(255) DEFAULT '',
  mo_umprz VARCHAR(255) DEFAULT '',
  mo_unmis VARCHAR(255) DEFAULT '',
  mo_codcfam VARCHAR(255) DEFAULT '',
  mo_subcommeca VARCHAR(255) DEFAULT '',
  mo_salcon VARCHAR(255) DEFAULT '',
  mo_anno INT DEFAULT 0,
  mo_numord INT DEFAULT 0,
  mo_riga INT DEFAULT 0,
  mo_codcena INT DEFAULT 0,
  mo_coddivi INT DEFAULT 0,
  mo_codiva INT DEFAULT 0,
  mo_codtpro INT DEFAULT 0,
  mo_commeca INT DEFAULT 0,
  mo_controp INT DEFAULT 0,
  mo_contocontr INT DEFAULT 0,
  mo_fase INT DEFAULT 0,
  mo_magaz INT DEFAULT 0,
  mo_magaz2 INT DEFAULT 0,
  mo_ktriga INT DEFAULT 0,
  mo_codclie INT DEFAULT 0,
  mo_lotto INT DEFAULT 0,
  mo_tcindtagl INT DEFAULT 0,
  mo_codrepr1 INT DEFAULT 0,
  mo_codrepr2 INT DEFAULT 0,
  mo_codrepr3 INT DEFAULT 0,
  mo_codrepr4 INT DEFAULT 0,
  mo_codrepr5 INT DEFAULT 0,
  mo_codrepr6 INT DEFAULT 0,
  mo_codrepr1out INT DEFAULT 0,
  mo_codrepr2out INT DEFAULT 0,
  mo_codrepr3out INT DEFAULT 0,
  mo_codrepr4out INT DEFAULT 0,
  mo_codrepr5out INT DEFAULT 0,
  mo_codrepr6out INT DEFAULT 0,
  mo_colli DECIMAL(18,6) DEFAULT 0,
  mo_misura1 DECIMAL(18,6) DEFAULT 0,
  mo_misura2 DECIMAL(18,6) DEFAULT 0,
  mo_misura3 DECIMAL(18,6) DEFAULT 0,
  mo_perqta DECIMAL(18,6) DEFAULT 1,
  mo_prelist DECIMAL(18,6) DEFAULT 0,
  mo_preziva DECIMAL(18,6) DEFAULT 0,
  mo_prezzo DECIMAL(18,6) DEFAULT 0,
  mo_provv DECIMAL(18,6) DEFAULT 0,
  mo_provv2 DECIMAL(18,6) DEFAULT 0,
  mo_przp DECIMAL(18,6) DEFAULT 0,
  mo_przpiva DECIMAL(18,6) DEFAULT 0,
  mo_qtap DECIMAL(18,6) DEFAULT 0,
  mo_quant DECIMAL(18,6) DEFAULT 0,
  mo_quaeva DECIMAL(18,6) DEFAULT 0,
  mo_scont1 DECIMAL(18,6) DEFAULT 0,
  mo_scont2 DECIMAL(18,6) DEFAULT 0,
  mo_scont3 DECIMAL(18,6) DEFAULT 0,
  mo_scont4 DECIMAL(18,6) DEFAULT 0,
  mo_scont5 DECIMAL(18,6) DEFAULT 0,
  mo_scont6 DECIMAL(18,6) DEFAULT 0,
  mo_scontp DECIMAL(18,6) DEFAULT 0,
  mo_scontv DECIMAL(18,6) DEFAULT 0,
  mo_valore DECIMAL(18,6) DEFAULT 0,
  mo_vprovv DECIMAL(18,6) DEFAULT 0,
  mo_vprovv2 DECIMAL(18,6) DEFAULT 0,
  mo_ricimp DECIMAL(18,6) DEFAULT 0,
  mo_qtadisimp DECIMAL(18,6) DEFAULT 0,
  mo_valdisimp DECIMAL(18,6) DEFAULT 0,
  mo_coldisimp DECIMAL(18,6) DEFAULT 0,
  mo_prov1percdiff DECIMAL(18,6) DEFAULT 0,
  mo_prov2percdiff DECIMAL(18,6) DEFAULT 0,
  mo_scpercdiff DECIMAL(18,6) DEFAULT 0,
  mo_datcons DATETIME,
  mo_datini DATETIME,
  mo_datfin DATETIME,
  mo_ultagg DATETIME
);

-- ==== Lines and pricing ====

-- Articles: units (primary ar_unmis, ar_unmis2 with ar_conver of them per primary unit, pack
-- ar_confez2 of ar_qtacon2 primary units, ar_um4 by the measures ar_misura1..3), the unit
-- proposed on a line (ar_umdapr) and the one prices are kept in (ar_umpdapr), VAT, classes and
-- management flags.
CREATE TABLE ARTICO (
  codditt VARCHAR(12) DEFAULT '',
  ar_codart VARCHAR(50) DEFAULT '',
  ar_descr VARCHAR(60) DEFAULT '',
  ar_desint VARCHAR(60) DEFAULT '',
  ar_note VARCHAR(255) DEFAULT '',
  ar_tipo VARCHAR(1) DEFAULT ' ',
  ar_unmis VARCHAR(3) DEFAULT '',
  ar_unmis2 VARCHAR(3) DEFAULT '',
  ar_conver DECIMAL(18,6) DEFAULT 0,
  ar_confez2 VARCHAR(3) DEFAULT '',
  ar_qtacon2 DECIMAL(18,6) DEFAULT 0,
  ar_um4 VARCHAR(3) DEFAULT '',
  ar_misura1 DECIMAL(18,6) DEFAULT 0,
  ar_misura2 DECIMAL(18,6) DEFAULT 0,
  ar_misura3 DECIMAL(18,6) DEFAULT 0,
  ar_umdapr VARCHAR(1) DEFAULT 'P',
  ar_umpdapr VARCHAR(1) DEFAULT 'P',
  ar_perqta DECIMAL(18,6) DEFAULT 1,
  ar_codiva INT DEFAULT 0,
  ar_tipokit VARCHAR(1) DEFAULT ' ',
  ar_flgift VARCHAR(1) DEFAULT 'N',
  ar_sostit VARCHAR(50) DEFAULT '',
  ar_blocco VARCHAR(1) DEFAULT 'N',
  ar_tipoopz VARCHAR(1) DEFAULT ' ',
  ar_codtagl INT DEFAULT 0,
  ar_gesfasi VARCHAR(1) DEFAULT 'N',
  ar_ultfase INT DEFAULT 0,
  ar_gesubic VARCHAR(1) DEFAULT 'N',
  ar_ubicaz VARCHAR(20) DEFAULT '',
  ar_geslotti VARCHAR(1) DEFAULT 'N',
  ar_tipscarlotx VARCHAR(1) DEFAULT 'F',
  ar_gestmatr VARCHAR(1) DEFAULT 'N',
  ar_gescomm VARCHAR(1) DEFAULT 'N',
  ar_famprod VARCHAR(6) DEFAULT ' ',
  ar_numecr INT DEFAULT 0,
  ar_reparto INT DEFAULT 0,
  ar_stainv VARCHAR(1) DEFAULT 'N',
  ar_pesoca VARCHAR(1) DEFAULT '0',
  ar_codnomc VARCHAR(12) DEFAULT ' ',
  ar_prorig VARCHAR(3) DEFAULT '',
  ar_percvst DECIMAL(18,6) DEFAULT 0,
  ar_pesonet DECIMAL(18,6) DEFAULT 0,
  ar_clascon INT DEFAULT 0,
  ar_claprov INT DEFAULT 0,
  ar_gruppo INT DEFAULT 0,
  ar_sotgru INT DEFAULT 0,
  ar_controp INT DEFAULT 0
);

-- Barcodes of the articles. Weight and value labels have Q or V in place of the digits read
-- (e.g. 2001234QQQQQC): the digits before them identify the article.
CREATE TABLE BARCODE (
  codditt VARCHAR(12) DEFAULT '',
  bc_code VARCHAR(50) DEFAULT '',
  bc_codart VARCHAR(50) DEFAULT '',
  bc_unmis VARCHAR(3) DEFAULT '',
  bc_quant DECIMAL(18,6) DEFAULT 1,
  bc_tagl VARCHAR(10) DEFAULT ' ',
  bc_fase INT DEFAULT 0
);

-- Codes customers and suppliers give the articles (caf_conto 0: any account).
CREATE TABLE CODARFO (
  codditt VARCHAR(12) DEFAULT '',
  caf_conto INT DEFAULT 0,
  caf_codarfo VARCHAR(50) DEFAULT '',
  caf_codart VARCHAR(50) DEFAULT ''
);

-- Handling units (UdC), by their barcode.
CREATE TABLE UDC (
  codditt VARCHAR(12) DEFAULT '',
  mp_barcode VARCHAR(50) DEFAULT '',
  mp_codart VARCHAR(50) DEFAULT '',
  mp_unmis VARCHAR(3) DEFAULT '',
  mp_colli DECIMAL(18,6) DEFAULT 0,
  mp_quant DECIMAL(18,6) DEFAULT 0,
  mp_fase INT DEFAULT 0,
  mp_lotto INT DEFAULT 0,
  mp_matric VARCHAR(50) DEFAULT '',
  mp_commeca INT DEFAULT 0,
  mp_tctaglia VARCHAR(10) DEFAULT ' ',
  mp_tcindtagl INT DEFAULT 0
);

-- Descriptions of the articles in other languages.
CREATE TABLE ARTLING (
  codditt VARCHAR(12) DEFAULT '',
  al_codart VARCHAR(50) DEFAULT '',
  al_codling INT DEFAULT 0,
  al_descr VARCHAR(60) DEFAULT '',
  al_desint VARCHAR(60) DEFAULT '',
  al_note VARCHAR(255) DEFAULT ''
);

-- Components of the kit articles.
CREATE TABLE ARTKIT (
  codditt VARCHAR(12) DEFAULT '',
  ak_codart VARCHAR(50) DEFAULT '',
  ak_riga INT DEFAULT 0,
  ak_codfigli VARCHAR(50) DEFAULT '',
  ak_desfigli VARCHAR(60) DEFAULT '',
  ak_unmis VARCHAR(3) DEFAULT '',
  ak_ump VARCHAR(3) DEFAULT '',
  ak_quant DECIMAL(18,6) DEFAULT 1
);

-- Phases of the articles, and articles by warehouse (location).
CREATE TABLE ARTFASI (codditt VARCHAR(12) DEFAULT '', af_codart VARCHAR(50) DEFAULT '', af_fase INT DEFAULT 0, af_descr VARCHAR(60) DEFAULT '');
CREATE TABLE ARTMAGA (codditt VARCHAR(12) DEFAULT '', am_codart VARCHAR(50) DEFAULT '', am_magaz INT DEFAULT 0, am_fase INT DEFAULT 0, am_ubicaz VARCHAR(20) DEFAULT '');

-- Lots of the articles (numeric alo_lotto, text alo_lottox), and their stock by warehouse.
CREATE TABLE ANALOTTI (
  codditt VARCHAR(12) DEFAULT '',
  alo_codart VARCHAR(50) DEFAULT '',
  alo_lotto INT DEFAULT 0,
  alo_lottox VARCHAR(50) DEFAULT '',
  alo_descr VARCHAR(60) DEFAULT '',
  alo_stato VARCHAR(3) DEFAULT '',
  alo_dtprod DATETIME,
  alo_dtscad DATETIME
);
CREATE VIEW ANALOTTIX AS SELECT * FROM ANALOTTI;
CREATE TABLE LOTTIPRO (codditt VARCHAR(12) DEFAULT '', lp_codart VARCHAR(50) DEFAULT '', lp_magaz INT DEFAULT 0, lp_fase INT DEFAULT 0, lp_lotto INT DEFAULT 0, lp_esist DECIMAL(18,6) DEFAULT 0);

-- Price lists (tb_ivato 'S': prices include VAT) and their prices. A price applies to the
-- list lc_listino, or to the customer lc_conto alone (a special price), for a unit (lc_unmis
-- blank: the primary one), a quantity band and a validity, lc_codtpro is a promotion's price.
CREATE TABLE TABLIST (codditt VARCHAR(12) DEFAULT '', tb_codlist INT DEFAULT 0, tb_deslist VARCHAR(60) DEFAULT '', tb_ivato VARCHAR(1) DEFAULT 'N');
CREATE TABLE LISTINI (
  lc_progr INTEGER PRIMARY KEY,
  codditt VARCHAR(12) DEFAULT '',
  lc_codart VARCHAR(50) DEFAULT '',
  lc_listino INT DEFAULT 0,
  lc_conto INT DEFAULT 0,
  lc_unmis VARCHAR(3) DEFAULT '',
  lc_fase INT DEFAULT 0,
  lc_codtpro INT DEFAULT 0,
  lc_daquant DECIMAL(18,6) DEFAULT 0,
  lc_aquant DECIMAL(18,6) DEFAULT 999999999,
  lc_datagg DATETIME DEFAULT '1900-01-01 00:00:00',
  lc_datscad DATETIME DEFAULT '2099-12-31 00:00:00',
  lc_prezzo DECIMAL(18,6) DEFAULT 0,
  lc_netto VARCHAR(1) DEFAULT 'N'
);

-- Discounts: for a customer and/or an article, or their discount classes (blank or 0: any).
CREATE TABLE SCONTI (
  so_progr INTEGER PRIMARY KEY,
  codditt VARCHAR(12) DEFAULT '',
  so_conto INT DEFAULT 0,
  so_codart VARCHAR(50) DEFAULT ' ',
  so_clscan INT DEFAULT 0,
  so_clscar INT DEFAULT 0,
  so_codtpro INT DEFAULT 0,
  so_daquant DECIMAL(18,6) DEFAULT 0,
  so_aquant DECIMAL(18,6) DEFAULT 999999999,
  so_datagg DATETIME DEFAULT '1900-01-01 00:00:00',
  so_datscad DATETIME DEFAULT '2099-12-31 00:00:00',
  so_sconto1 DECIMAL(18,6) DEFAULT 0,
  so_sconto2 DECIMAL(18,6) DEFAULT 0,
  so_sconto3 DECIMAL(18,6) DEFAULT 0,
  so_sconto4 DECIMAL(18,6) DEFAULT 0,
  so_sconto5 DECIMAL(18,6) DEFAULT 0,
  so_sconto6 DECIMAL(18,6) DEFAULT 0
);

-- Commissions of the agents: a percentage or a value per unit, for an article, a customer or
-- their commission classes (blank or 0: any).
CREATE TABLE PROVVIG (
  codditt VARCHAR(12) DEFAULT '',
  pv_codage INT DEFAULT 0,
  pv_codart VARCHAR(50) DEFAULT ' ',
  pv_conto INT DEFAULT 0,
  pv_clprar INT DEFAULT 0,
  pv_clpran INT DEFAULT 0,
  pv_datagg DATETIME DEFAULT '1900-01-01 00:00:00',
  pv_datscad DATETIME DEFAULT '2099-12-31 00:00:00',
  pv_provv DECIMAL(18,6) DEFAULT 0,
  pv_vprovv DECIMAL(18,6) DEFAULT 0
);

-- Warehouse causali (tb_esist -1: the line unloads the warehouse, tb_causec: the causale of the
-- second warehouse, tb_testci other than ' ': a cost centre is required), counterparts, cost
-- centres, families, divisions, nomenclatures (ta_um2: supplementary unit), promotion types,
-- job orders and sub-orders.
CREATE TABLE TABCAUM (codditt VARCHAR(12) DEFAULT '', tb_codcaum INT DEFAULT 0, tb_descaum VARCHAR(60) DEFAULT '', tb_esist INT DEFAULT 0, tb_causec INT DEFAULT 0, tb_testci VARCHAR(1) DEFAULT ' ');
CREATE TABLE TABCOVE (codditt VARCHAR(12) DEFAULT '', tb_codcove INT DEFAULT 0, tb_descove VARCHAR(60) DEFAULT '', tb_concova INT DEFAULT 0);
CREATE TABLE TABCENA (codditt VARCHAR(12) DEFAULT '', tb_codcena INT DEFAULT 0, tb_descena VARCHAR(60) DEFAULT '');
CREATE TABLE TABCFAM (codditt VARCHAR(12) DEFAULT '', tb_codcfam VARCHAR(6) DEFAULT '', tb_descfam VARCHAR(60) DEFAULT '');
CREATE TABLE TABDIVI (codditt VARCHAR(12) DEFAULT '', tb_coddivi INT DEFAULT 0, tb_desdivi VARCHAR(60) DEFAULT '');
CREATE TABLE TARIC (codditt VARCHAR(12) DEFAULT '', ta_codnomc VARCHAR(12) DEFAULT '', ta_descr VARCHAR(60) DEFAULT '', ta_um2 VARCHAR(3) DEFAULT '');
CREATE TABLE TABTPRO (codditt VARCHAR(12) DEFAULT '', tb_codtpro INT DEFAULT 0, tb_destpro VARCHAR(60) DEFAULT '');
CREATE TABLE COMMESS (codditt VARCHAR(12) DEFAULT '', co_comme INT DEFAULT 0, co_descr1 VARCHAR(60) DEFAULT '');
CREATE TABLE SUBCOMM (codditt VARCHAR(12) DEFAULT '', sco_commeca INT DEFAULT 0, sco_subcommeca VARCHAR(12) DEFAULT '', sco_descr VARCHAR(60) DEFAULT '');

-- Size tables: the sizes tb_dest01..24 of a size table.
CREATE TABLE TABTAGL (
  codditt VARCHAR(12) DEFAULT '', tb_codtagl INT DEFAULT 0, tb_destagl VARCHAR(60) DEFAULT '',
  tb_dest01 VARCHAR(10) DEFAULT '', tb_dest02 VARCHAR(10) DEFAULT '', tb_dest03 VARCHAR(10) DEFAULT '', tb_dest04 VARCHAR(10) DEFAULT '',
  tb_dest05 VARCHAR(10) DEFAULT '', tb_dest06 VARCHAR(10) DEFAULT '', tb_dest07 VARCHAR(10) DEFAULT '', tb_dest08 VARCHAR(10) DEFAULT '',
  tb_dest09 VARCHAR(10) DEFAULT '', tb_dest10 VARCHAR(10) DEFAULT '', tb_dest11 VARCHAR(10) DEFAULT '', tb_dest12 VARCHAR(10) DEFAULT '',
  tb_dest13 VARCHAR(10) DEFAULT '', tb_dest14 VARCHAR(10) DEFAULT '', tb_dest15 VARCHAR(10) DEFAULT '', tb_dest16 VARCHAR(10) DEFAULT '',
  tb_dest17 VARCHAR(10) DEFAULT '', tb_dest18 VARCHAR(10) DEFAULT '', tb_dest19 VARCHAR(10) DEFAULT '', tb_dest20 VARCHAR(10) DEFAULT '',
  tb_dest21 VARCHAR(10) DEFAULT '', tb_dest22 VARCHAR(10) DEFAULT '', tb_dest23 VARCHAR(10) DEFAULT '', tb_dest24 VARCHAR(10) DEFAULT ''
);

-- Promotions (tb_tipopr 'P': percentage tb_perc on the lines, 'O': the gifts of PROMOMAG for
-- every tb_qtamin units bought), valid in a period, for a store and a customer (0: any).
CREATE TABLE TABREPR (
  codditt VARCHAR(12) DEFAULT '',
  tb_codrepr INT DEFAULT 0,
  tb_desrepr VARCHAR(60) DEFAULT '',
  tb_tipopr VARCHAR(1) DEFAULT 'P',
  tb_perc DECIMAL(18,6) DEFAULT 0,
  tb_qtamin DECIMAL(18,6) DEFAULT 1,
  tb_fltutti VARCHAR(1) DEFAULT 'N',
  tb_codart VARCHAR(50) DEFAULT ' ',
  tb_codlsar INT DEFAULT 0,
  tb_gruppo INT DEFAULT 0,
  tb_sotgru INT DEFAULT 0,
  tb_codcfam VARCHAR(6),
  tb_flnosconti VARCHAR(1) DEFAULT 'N',
  tb_flscontsup VARCHAR(1) DEFAULT 'N',
  tb_codstab INT DEFAULT 0,
  tb_conto INT DEFAULT 0,
  tb_dtinizio DATETIME DEFAULT '1900-01-01 00:00:00',
  tb_dtfine DATETIME DEFAULT '2099-12-31 00:00:00'
);
CREATE TABLE PROMOMAG (codditt VARCHAR(12) DEFAULT '', pm_codrepr INT DEFAULT 0, pm_codart VARCHAR(50) DEFAULT '', pm_quant DECIMAL(18,6) DEFAULT 1);

-- Who may authorise a line beyond a retail limit (MsgBoxErrRetail): the operator, the password
-- and the limit ra_valore for the personalisation ra_pers.
CREATE TABLE RETAILAUT (codditt VARCHAR(12) DEFAULT '', ra_opnome VARCHAR(60) DEFAULT '', ra_passwd VARCHAR(60) DEFAULT '', ra_pers VARCHAR(60) DEFAULT '', ra_valore VARCHAR(60) DEFAULT '');

-- ==== Header, totals and the ticket ====

-- Agents, carriers, our banks, seasons, packaging aspect, transaction natures, statistical
-- regimes (numeric codes), delivery terms and transport modes (text codes).
CREATE TABLE TABCAGE (codditt VARCHAR(12) DEFAULT '', tb_codcage INT DEFAULT 0, tb_descage VARCHAR(60) DEFAULT '');
CREATE TABLE TABVETT (codditt VARCHAR(12) DEFAULT '', tb_codvett INT DEFAULT 0, tb_desvett VARCHAR(60) DEFAULT '', tb_codforn INT DEFAULT 0);
CREATE TABLE TABBANC (codditt VARCHAR(12) DEFAULT '', tb_codbanc INT DEFAULT 0, tb_desbanc VARCHAR(60) DEFAULT '');
CREATE TABLE TABSTAG (codditt VARCHAR(12) DEFAULT '', tb_codstag INT DEFAULT 0, tb_desstag VARCHAR(60) DEFAULT '');
CREATE TABLE TABASPE (codditt VARCHAR(12) DEFAULT '', tb_codaspe INT DEFAULT 0, tb_desaspe VARCHAR(60) DEFAULT '');
CREATE TABLE TABNTRA (codditt VARCHAR(12) DEFAULT '', tb_codntra INT DEFAULT 0, tb_desntra VARCHAR(60) DEFAULT '');
CREATE TABLE TABRSTA (codditt VARCHAR(12) DEFAULT '', tb_codrsta INT DEFAULT 0, tb_desrsta VARCHAR(60) DEFAULT '');
CREATE TABLE TABPORT (codditt VARCHAR(12) DEFAULT '', tb_codport VARCHAR(3) DEFAULT '', tb_desport VARCHAR(60) DEFAULT '');
CREATE TABLE TABMPOR (codditt VARCHAR(12) DEFAULT '', tb_codmpor VARCHAR(3) DEFAULT '', tb_desmpor VARCHAR(60) DEFAULT '');

-- Bank codes: ABI (bank) and CAB (branch of a bank).
CREATE TABLE ABI (codditt VARCHAR(12) DEFAULT '', ab_abi INT DEFAULT 0, ab_descr VARCHAR(60) DEFAULT '');
CREATE TABLE CAB (codditt VARCHAR(12) DEFAULT '', cb_abi INT DEFAULT 0, cb_cab INT DEFAULT 0, cb_descr VARCHAR(60) DEFAULT '');

-- Currencies, with the decimals of their amounts and unit prices.
CREATE TABLE TABVALU (
  codditt VARCHAR(12) DEFAULT '',
  tb_codvalu INT DEFAULT 0,
  tb_nomvalu VARCHAR(30) DEFAULT '',
  tb_decimp INT DEFAULT 2,
  tb_decpru INT DEFAULT 5
);

-- Financial years: year tb_codesco runs from tb_dtinies to tb_dtfines.
CREATE TABLE TABESCO (
  codditt VARCHAR(12) DEFAULT '',
  tb_codesco INT DEFAULT 0,
  tb_dtinies DATETIME,
  tb_dtfines DATETIME
);

-- Cash movements of the tills: mc_causale 'A' is the opening of the till mc_codrepc, mc_progr
-- numbers a movement, mc_tipork/mc_anno/mc_serie/mc_numdoc give the document it belongs to,
-- mc_importo is its amount, collected by payment mc_codpaga for retail operation mc_codreto.
CREATE TABLE MOVCASSA (
  codditt VARCHAR(12) DEFAULT '',
  mc_codrepc VARCHAR(60) DEFAULT '',
  mc_causale VARCHAR(1) DEFAULT '',
  mc_datmov DATETIME,
  mc_oramovi DECIMAL(18,6) DEFAULT 0,
  mc_progr INT DEFAULT 0,
  mc_tipork VARCHAR(1) DEFAULT '',
  mc_anno INT DEFAULT 0,
  mc_serie VARCHAR(3) DEFAULT ' ',
  mc_numdoc INT DEFAULT 0,
  mc_codreto INT DEFAULT 0,
  mc_conto INT DEFAULT 0,
  mc_note VARCHAR(255) DEFAULT '',
  mc_codpaga INT DEFAULT 0,
  mc_importo DECIMAL(18,6) DEFAULT 0,
  mc_opnome VARCHAR(60) DEFAULT ''
);

-- Till closings: when (hh.mm) and by whom closing cc_progchiu was made.
CREATE TABLE CHIUCASSA (
  codditt VARCHAR(12) DEFAULT '',
  cc_progchiu INT DEFAULT 0,
  cc_dachiu DATETIME,
  cc_orachiu DECIMAL(18,6) DEFAULT 0,
  cc_opnome VARCHAR(60) DEFAULT ''
);

-- ==== Documents ====
-- Stock of an article by warehouse, phase, job order (0 = none) and size (blank = none).
CREATE TABLE ARTPRO (
  codditt VARCHAR(12) DEFAULT '',
  ap_codart VARCHAR(50) DEFAULT '',
  ap_magaz INT DEFAULT 0,
  ap_fase INT DEFAULT 0,
  ap_commeca INT DEFAULT 0,
  ap_tctaglia VARCHAR(10) DEFAULT '',
  ap_esist DECIMAL(18,6) DEFAULT 0,
  ap_prenot DECIMAL(18,6) DEFAULT 0,
  ap_impeg DECIMAL(18,6) DEFAULT 0,
  ap_ordin DECIMAL(18,6) DEFAULT 0,
  ap_ultcos DECIMAL(18,6) DEFAULT 0
);

-- Serial numbers of the lines of a document.
CREATE TABLE MOVMATR (
  codditt VARCHAR(12) DEFAULT '',
  mma_tipork VARCHAR(1) DEFAULT '',
  mma_anno INT DEFAULT 0,
  mma_serie VARCHAR(3) DEFAULT ' ',
  mma_numdoc INT DEFAULT 0,
  mma_riga INT DEFAULT 0,
  mma_rigaa INT DEFAULT 0,
  mma_quant DECIMAL(18,6) DEFAULT 0,
  mma_matric VARCHAR(50) DEFAULT '',
  mma_note VARCHAR(255) DEFAULT ''
);

-- Button layout of the point of sale, by store and department.
CREATE TABLE CONFPULS (
  codditt VARCHAR(12) DEFAULT '',
  pu_codstab INT DEFAULT 0,
  pu_codrere INT DEFAULT 0,
  pu_pulsante INT DEFAULT 0,
  pu_descr VARCHAR(60) DEFAULT '',
  pu_codart VARCHAR(50) DEFAULT ''
);

-- Movements of gift cards and vouchers (mg_matric: the card's or voucher's code, mg_codart: the
-- gift-card article, 'D' for a voucher) and of prepaid cards (mg_codtes), each booked by a
-- document (mg_tipork, mg_anno, mg_serie, mg_numdoc). A card's credit is the sum of its
-- movements (net mg_valore, with VAT mg_valoreivato): a sale or a top-up adds, a use or a
-- payment takes away. mg_progrmc is the cash movement (MOVCASSA) of a top-up.
CREATE TABLE MOVGIFT (
  mg_progr INTEGER PRIMARY KEY,
  codditt VARCHAR(12) DEFAULT '',
  mg_matric VARCHAR(50) DEFAULT '',
  mg_codtes INT DEFAULT 0,
  mg_codart VARCHAR(50) DEFAULT '',
  mg_dtmov DATETIME,
  mg_dtscad DATETIME,
  mg_tipork VARCHAR(1) DEFAULT '',
  mg_anno INT DEFAULT 0,
  mg_serie VARCHAR(3) DEFAULT ' ',
  mg_numdoc INT DEFAULT 0,
  mg_valore DECIMAL(18,6) DEFAULT 0,
  mg_valoreivato DECIMAL(18,6) DEFAULT 0,
  mg_progrmc INT DEFAULT 0
);

-- Gift-card articles: value, whether a card must be used up at once, expiry.
CREATE TABLE ARTICOGIFT (
  codditt VARCHAR(12) DEFAULT '',
  ag_codart VARCHAR(50) DEFAULT '',
  ag_valore DECIMAL(18,6) DEFAULT 0,
  ag_asaldo VARCHAR(1) DEFAULT 'N',
  ag_dtscad DATETIME
);

-- Loyalty points of a card by document.
CREATE TABLE TESPUNTI (
  codditt VARCHAR(12) DEFAULT '',
  tp_codtes INT DEFAULT 0,
  tp_tipork VARCHAR(1) DEFAULT '',
  tp_anno INT DEFAULT 0,
  tp_serie VARCHAR(3) DEFAULT ' ',
  tp_numdoc INT DEFAULT 0,
  tp_punti INT DEFAULT 0
);


-- ==== Cash register and POS terminal ====

-- Cash registers (the workstation's tb_codreec). File mode (tb_sagenfile 'S'): the receipt is written
-- to tb_sanomefile in tb_dirfile, then the semaphore tb_safilesema (a copy of SR_STARX.001 there, or
-- the text tb_cfgstr3). Otherwise the export profile tb_profilo copies tb_tabellain to tb_tabellaou.
-- tb_cfgstr1 display layout (N off, 1, 2, U) of width tb_cfgnum1, tb_cfgstr2 'R' non-fiscal receipts,
-- tb_cfgstr4 document reference (T text, B/X barcode), tb_cfgchk1..6 the writer's options. The export
-- profile selects the document's lines, so its input table is MOVMAG.
CREATE TABLE TABREEC (
  codditt VARCHAR(12) DEFAULT '',
  tb_codreec INT DEFAULT 0,
  tb_desreec VARCHAR(60) DEFAULT '',
  tb_profilo INT DEFAULT 0,
  tb_tabellain VARCHAR(30) DEFAULT '',
  tb_tabellaou VARCHAR(30) DEFAULT '',
  tb_dirfile VARCHAR(255) DEFAULT '',
  tb_timeout INT DEFAULT 0,
  tb_comando VARCHAR(255) DEFAULT '',
  tb_sagenfile VARCHAR(1) DEFAULT 'N',
  tb_sanomefile VARCHAR(60) DEFAULT '',
  tb_safilesema VARCHAR(60) DEFAULT '',
  tb_samaxdesart INT DEFAULT 20,
  tb_sascval VARCHAR(1) DEFAULT 'N',
  tb_saesvalnet VARCHAR(1) DEFAULT 'N',
  tb_saestppag VARCHAR(1) DEFAULT 'N',
  tb_saesresto VARCHAR(1) DEFAULT 'N',
  tb_saqtaprzdescr VARCHAR(1) DEFAULT 'N',
  tb_cfgstr1 VARCHAR(1) DEFAULT 'N',
  tb_cfgstr2 VARCHAR(1) DEFAULT '',
  tb_cfgstr3 VARCHAR(60) DEFAULT '',
  tb_cfgstr4 VARCHAR(1) DEFAULT '',
  tb_cfgchk1 VARCHAR(1) DEFAULT 'N',
  tb_cfgchk2 VARCHAR(1) DEFAULT 'N',
  tb_cfgchk3 VARCHAR(1) DEFAULT 'N',
  tb_cfgchk4 VARCHAR(1) DEFAULT 'N',
  tb_cfgchk5 VARCHAR(1) DEFAULT 'N',
  tb_cfgchk6 VARCHAR(1) DEFAULT 'N',
  tb_cfgnum1 INT DEFAULT 0
);

-- ==== Gift cards, vouchers, prepaid cards, points, returns ====

-- Prepaid and loyalty cards of the customers (et_codtes of a sale).
CREATE TABLE RETESSERE (
  codditt VARCHAR(12) DEFAULT '',
  ret_codtes INT DEFAULT 0
);

-- Retail operation types of the cash movements: tb_ricarica 'S' marks the card top-up.
CREATE TABLE TABRETO (
  codditt VARCHAR(12) DEFAULT '',
  tb_codreto INT DEFAULT 0,
  tb_ricarica VARCHAR(1) DEFAULT 'N'
);

-- ==== Imports ====
