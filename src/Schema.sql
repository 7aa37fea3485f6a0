-- Schema of the SytaVan database (SQLite). One CREATE TABLE per table that a job reads or writes.

-- open/new: the tables of a document, as CLDVEBOLL.ApriDocumento loads them
CREATE TABLE testmag (
    codditt TEXT DEFAULT ' ',
    tm_tipork TEXT DEFAULT ' ',
    tm_anno INTEGER DEFAULT 0,
    tm_serie TEXT DEFAULT ' ',
    tm_numdoc INTEGER DEFAULT 0,
    tm_abbuono DECIMAL DEFAULT 0,
    tm_abbuonov DECIMAL DEFAULT 0,
    tm_abi INTEGER DEFAULT 0,
    tm_acuradi TEXT DEFAULT ' ',
    tm_alffat TEXT DEFAULT ' ',
    tm_alfpar TEXT DEFAULT ' ',
    tm_alfpro TEXT DEFAULT ' ',
    tm_ancap TEXT DEFAULT ' ',
    tm_ancitta TEXT DEFAULT ' ',
    tm_ancodfis TEXT DEFAULT ' ',
    tm_andescr1 TEXT DEFAULT ' ',
    tm_andescr2 TEXT DEFAULT ' ',
    tm_anindir TEXT DEFAULT ' ',
    tm_annfat INTEGER DEFAULT 0,
    tm_annorif INTEGER DEFAULT 0,
    tm_annotco INTEGER DEFAULT 0,
    tm_annpar INTEGER DEFAULT 0,
    tm_anprov TEXT DEFAULT ' ',
    tm_aspetto TEXT DEFAULT ' ',
    tm_banc1 TEXT DEFAULT ' ',
    tm_banc2 TEXT DEFAULT ' ',
    tm_blocco TEXT DEFAULT 'N',
    tm_bolli DECIMAL DEFAULT 0,
    tm_bolliv DECIMAL DEFAULT 0,
    tm_cab INTEGER DEFAULT 0,
    tm_cambio DECIMAL DEFAULT 0,
    tm_causale INTEGER DEFAULT 0,
    tm_causcap INTEGER DEFAULT 0,
    tm_caustra TEXT DEFAULT ' ',
    tm_ccambiati INTEGER DEFAULT 0,
    tm_cig TEXT DEFAULT ' ',
    tm_codagen INTEGER DEFAULT 0,
    tm_codagen2 INTEGER DEFAULT 0,
    tm_codaspe TEXT DEFAULT ' ',
    tm_codbanc INTEGER DEFAULT 0,
    tm_codcena INTEGER DEFAULT 0,
    tm_codcfam TEXT DEFAULT ' ',
    tm_codchia INTEGER DEFAULT 0,
    tm_codcli INTEGER DEFAULT 0,
    tm_coddest INTEGER DEFAULT 0,
    tm_coddest2 INTEGER DEFAULT 0,
    tm_coddivi INTEGER DEFAULT 0,
    tm_coderog TEXT DEFAULT ' ',
    tm_codese INTEGER DEFAULT 0,
    tm_codiva_1 INTEGER DEFAULT 0,
    tm_codiva_2 INTEGER DEFAULT 0,
    tm_codiva_3 INTEGER DEFAULT 0,
    tm_codiva_4 INTEGER DEFAULT 0,
    tm_codiva_5 INTEGER DEFAULT 0,
    tm_codiva_6 INTEGER DEFAULT 0,
    tm_codiva_7 INTEGER DEFAULT 0,
    tm_codiva_8 INTEGER DEFAULT 0,
    tm_codmodi TEXT DEFAULT ' ',
    tm_codntra INTEGER DEFAULT 0,
    tm_codpaga INTEGER DEFAULT 0,
    tm_codpaga2 INTEGER DEFAULT 0,
    tm_codport TEXT DEFAULT ' ',
    tm_codrsta INTEGER DEFAULT 0,
    tm_codstag INTEGER DEFAULT 0,
    tm_commeca INTEGER DEFAULT 0,
    tm_contfatt INTEGER DEFAULT 0,
    tm_conto INTEGER DEFAULT 0,
    tm_controp INTEGER DEFAULT 0,
    tm_cosdog DECIMAL DEFAULT 0,
    tm_costrasp DECIMAL DEFAULT 0,
    tm_cosvar1 DECIMAL DEFAULT 0,
    tm_cosvar2 DECIMAL DEFAULT 0,
    tm_cosvar3 DECIMAL DEFAULT 0,
    tm_cup TEXT DEFAULT ' ',
    tm_datapag DATETIME,
    tm_datapag2 DATETIME,
    tm_datcrea DATETIME,
    tm_datdoc DATETIME,
    tm_datfat DATETIME,
    tm_datpar DATETIME,
    tm_datregef DATETIME,
    tm_datregin DATETIME,
    tm_datregom DATETIME,
    tm_datsca_1 DATETIME,
    tm_datsca_2 DATETIME,
    tm_datsca_3 DATETIME,
    tm_datsca_4 DATETIME,
    tm_datsca_5 DATETIME,
    tm_datsca_6 DATETIME,
    tm_datsca_7 DATETIME,
    tm_datsca_8 DATETIME,
    tm_dtcomiva DATETIME,
    tm_dtiniz DATETIME,
    tm_flbolli TEXT DEFAULT 'N',
    tm_flcont TEXT DEFAULT 'N',
    tm_flevas TEXT DEFAULT 'N',
    tm_flfatt TEXT DEFAULT 'N',
    tm_flprov TEXT DEFAULT 'N',
    tm_flscdb TEXT DEFAULT 'N',
    tm_flspinc TEXT DEFAULT 'N',
    tm_idpick INTEGER DEFAULT 0,
    tm_imponib_1 DECIMAL DEFAULT 0,
    tm_imponib_2 DECIMAL DEFAULT 0,
    tm_imponib_3 DECIMAL DEFAULT 0,
    tm_imponib_4 DECIMAL DEFAULT 0,
    tm_imponib_5 DECIMAL DEFAULT 0,
    tm_imponib_6 DECIMAL DEFAULT 0,
    tm_imponib_7 DECIMAL DEFAULT 0,
    tm_imponib_8 DECIMAL DEFAULT 0,
    tm_imponibv_1 DECIMAL DEFAULT 0,
    tm_imponibv_2 DECIMAL DEFAULT 0,
    tm_imponibv_3 DECIMAL DEFAULT 0,
    tm_imponibv_4 DECIMAL DEFAULT 0,
    tm_imponibv_5 DECIMAL DEFAULT 0,
    tm_imponibv_6 DECIMAL DEFAULT 0,
    tm_imponibv_7 DECIMAL DEFAULT 0,
    tm_imponibv_8 DECIMAL DEFAULT 0,
    tm_imposta_1 DECIMAL DEFAULT 0,
    tm_imposta_2 DECIMAL DEFAULT 0,
    tm_imposta_3 DECIMAL DEFAULT 0,
    tm_imposta_4 DECIMAL DEFAULT 0,
    tm_imposta_5 DECIMAL DEFAULT 0,
    tm_imposta_6 DECIMAL DEFAULT 0,
    tm_imposta_7 DECIMAL DEFAULT 0,
    tm_imposta_8 DECIMAL DEFAULT 0,
    tm_impprov DECIMAL DEFAULT 0,
    tm_impsca_1 DECIMAL DEFAULT 0,
    tm_impsca_2 DECIMAL DEFAULT 0,
    tm_impsca_3 DECIMAL DEFAULT 0,
    tm_impsca_4 DECIMAL DEFAULT 0,
    tm_impsca_5 DECIMAL DEFAULT 0,
    tm_impsca_6 DECIMAL DEFAULT 0,
    tm_impsca_7 DECIMAL DEFAULT 0,
    tm_impsca_8 DECIMAL DEFAULT 0,
    tm_impscav_1 DECIMAL DEFAULT 0,
    tm_impscav_2 DECIMAL DEFAULT 0,
    tm_impscav_3 DECIMAL DEFAULT 0,
    tm_impscav_4 DECIMAL DEFAULT 0,
    tm_impscav_5 DECIMAL DEFAULT 0,
    tm_impscav_6 DECIMAL DEFAULT 0,
    tm_impscav_7 DECIMAL DEFAULT 0,
    tm_impscav_8 DECIMAL DEFAULT 0,
    tm_intra TEXT DEFAULT 'N',
    tm_intrarettif TEXT DEFAULT 'N',
    tm_listino INTEGER DEFAULT 0,
    tm_magaz INTEGER DEFAULT 0,
    tm_magaz2 INTEGER DEFAULT 0,
    tm_magimp INTEGER DEFAULT 0,
    tm_meserif INTEGER DEFAULT 0,
    tm_note TEXT DEFAULT ' ',
    tm_nregiva INTEGER DEFAULT 0,
    tm_numfat INTEGER DEFAULT 0,
    tm_numpar INTEGER DEFAULT 0,
    tm_numprot INTEGER DEFAULT 0,
    tm_numregef INTEGER DEFAULT 0,
    tm_numregom INTEGER DEFAULT 0,
    tm_numrgin INTEGER DEFAULT 0,
    tm_opcrea TEXT DEFAULT ' ',
    tm_opnome TEXT DEFAULT ' ',
    tm_oriniz DECIMAL DEFAULT 0,
    tm_paepag TEXT DEFAULT ' ',
    tm_pagato DECIMAL DEFAULT 0,
    tm_pagato2 DECIMAL DEFAULT 0,
    tm_pagatov DECIMAL DEFAULT 0,
    tm_peso DECIMAL DEFAULT 0,
    tm_pesonetto DECIMAL DEFAULT 0,
    tm_porto TEXT DEFAULT ' ',
    tm_proforma TEXT DEFAULT 'N',
    tm_protrif INTEGER DEFAULT 0,
    tm_resto DECIMAL DEFAULT 0,
    tm_riferim TEXT DEFAULT ' ',
    tm_riferimpa TEXT DEFAULT ' ',
    tm_salacceva TEXT DEFAULT 'N',
    tm_salriemrf TEXT DEFAULT 'N',
    tm_scont1 DECIMAL DEFAULT 0,
    tm_scont2 DECIMAL DEFAULT 0,
    tm_scopag DECIMAL DEFAULT 0,
    tm_scorpo TEXT DEFAULT 'N',
    tm_sez3rif INTEGER DEFAULT 0,
    tm_sezdogrif INTEGER DEFAULT 0,
    tm_speacc DECIMAL DEFAULT 0,
    tm_speaccv DECIMAL DEFAULT 0,
    tm_speimb DECIMAL DEFAULT 0,
    tm_speimbv DECIMAL DEFAULT 0,
    tm_speinc DECIMAL DEFAULT 0,
    tm_speincv DECIMAL DEFAULT 0,
    tm_subcommeca TEXT DEFAULT ' ',
    tm_tipobf INTEGER DEFAULT 0,
    tm_tiporkfat TEXT DEFAULT ' ',
    tm_tippaga_1 INTEGER DEFAULT 0,
    tm_tippaga_2 INTEGER DEFAULT 0,
    tm_tippaga_3 INTEGER DEFAULT 0,
    tm_tippaga_4 INTEGER DEFAULT 0,
    tm_tippaga_5 INTEGER DEFAULT 0,
    tm_tippaga_6 INTEGER DEFAULT 0,
    tm_tippaga_7 INTEGER DEFAULT 0,
    tm_tippaga_8 INTEGER DEFAULT 0,
    tm_totacceva DECIMAL DEFAULT 0,
    tm_totaccevav DECIMAL DEFAULT 0,
    tm_totcoll DECIMAL DEFAULT 0,
    tm_totdoc DECIMAL DEFAULT 0,
    tm_totdocv DECIMAL DEFAULT 0,
    tm_totmerce DECIMAL DEFAULT 0,
    tm_totmercev DECIMAL DEFAULT 0,
    tm_totomag DECIMAL DEFAULT 0,
    tm_totomagv DECIMAL DEFAULT 0,
    tm_totprov DECIMAL DEFAULT 0,
    tm_totprov2 DECIMAL DEFAULT 0,
    tm_totriemrf DECIMAL DEFAULT 0,
    tm_totriemrfv DECIMAL DEFAULT 0,
    tm_trimrif INTEGER DEFAULT 0,
    tm_ultagg DATETIME,
    tm_valuta INTEGER DEFAULT 0,
    tm_vettor INTEGER DEFAULT 0,
    tm_vettor2 INTEGER DEFAULT 0,
    tm_vistato TEXT DEFAULT 'N',
    PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc)
);

CREATE TABLE testmagc (
    codditt TEXT DEFAULT ' ',
    tm_tipork TEXT DEFAULT ' ',
    tm_anno INTEGER DEFAULT 0,
    tm_serie TEXT DEFAULT ' ',
    tm_numdoc INTEGER DEFAULT 0,
    tm_ccontr_1 INTEGER DEFAULT 0,
    tm_ccontr_10 INTEGER DEFAULT 0,
    tm_ccontr_11 INTEGER DEFAULT 0,
    tm_ccontr_12 INTEGER DEFAULT 0,
    tm_ccontr_13 INTEGER DEFAULT 0,
    tm_ccontr_14 INTEGER DEFAULT 0,
    tm_ccontr_15 INTEGER DEFAULT 0,
    tm_ccontr_16 INTEGER DEFAULT 0,
    tm_ccontr_17 INTEGER DEFAULT 0,
    tm_ccontr_18 INTEGER DEFAULT 0,
    tm_ccontr_19 INTEGER DEFAULT 0,
    tm_ccontr_2 INTEGER DEFAULT 0,
    tm_ccontr_20 INTEGER DEFAULT 0,
    tm_ccontr_3 INTEGER DEFAULT 0,
    tm_ccontr_4 INTEGER DEFAULT 0,
    tm_ccontr_5 INTEGER DEFAULT 0,
    tm_ccontr_6 INTEGER DEFAULT 0,
    tm_ccontr_7 INTEGER DEFAULT 0,
    tm_ccontr_8 INTEGER DEFAULT 0,
    tm_ccontr_9 INTEGER DEFAULT 0,
    tm_codrepc TEXT DEFAULT ' ',
    tm_codstab INTEGER DEFAULT 0,
    tm_codtes INTEGER DEFAULT 0,
    tm_codtes2 INTEGER DEFAULT 0,
    tm_codtes3 INTEGER DEFAULT 0,
    tm_codtes4 INTEGER DEFAULT 0,
    tm_codtes5 INTEGER DEFAULT 0,
    tm_codtes6 INTEGER DEFAULT 0,
    tm_datpromo DATETIME,
    tm_datsco DATETIME,
    tm_dianno INTEGER DEFAULT 0,
    tm_dinumero INTEGER DEFAULT 0,
    tm_impcont_1 DECIMAL DEFAULT 0,
    tm_impcont_10 DECIMAL DEFAULT 0,
    tm_impcont_11 DECIMAL DEFAULT 0,
    tm_impcont_12 DECIMAL DEFAULT 0,
    tm_impcont_13 DECIMAL DEFAULT 0,
    tm_impcont_14 DECIMAL DEFAULT 0,
    tm_impcont_15 DECIMAL DEFAULT 0,
    tm_impcont_16 DECIMAL DEFAULT 0,
    tm_impcont_17 DECIMAL DEFAULT 0,
    tm_impcont_18 DECIMAL DEFAULT 0,
    tm_impcont_19 DECIMAL DEFAULT 0,
    tm_impcont_2 DECIMAL DEFAULT 0,
    tm_impcont_20 DECIMAL DEFAULT 0,
    tm_impcont_3 DECIMAL DEFAULT 0,
    tm_impcont_4 DECIMAL DEFAULT 0,
    tm_impcont_5 DECIMAL DEFAULT 0,
    tm_impcont_6 DECIMAL DEFAULT 0,
    tm_impcont_7 DECIMAL DEFAULT 0,
    tm_impcont_8 DECIMAL DEFAULT 0,
    tm_impcont_9 DECIMAL DEFAULT 0,
    tm_impcontv_1 DECIMAL DEFAULT 0,
    tm_impcontv_10 DECIMAL DEFAULT 0,
    tm_impcontv_11 DECIMAL DEFAULT 0,
    tm_impcontv_12 DECIMAL DEFAULT 0,
    tm_impcontv_13 DECIMAL DEFAULT 0,
    tm_impcontv_14 DECIMAL DEFAULT 0,
    tm_impcontv_15 DECIMAL DEFAULT 0,
    tm_impcontv_16 DECIMAL DEFAULT 0,
    tm_impcontv_17 DECIMAL DEFAULT 0,
    tm_impcontv_18 DECIMAL DEFAULT 0,
    tm_impcontv_19 DECIMAL DEFAULT 0,
    tm_impcontv_2 DECIMAL DEFAULT 0,
    tm_impcontv_20 DECIMAL DEFAULT 0,
    tm_impcontv_3 DECIMAL DEFAULT 0,
    tm_impcontv_4 DECIMAL DEFAULT 0,
    tm_impcontv_5 DECIMAL DEFAULT 0,
    tm_impcontv_6 DECIMAL DEFAULT 0,
    tm_impcontv_7 DECIMAL DEFAULT 0,
    tm_impcontv_8 DECIMAL DEFAULT 0,
    tm_impcontv_9 DECIMAL DEFAULT 0,
    tm_numsco INTEGER DEFAULT 0,
    tm_orasco DECIMAL DEFAULT 0,
    tm_orpromo DECIMAL DEFAULT 0,
    tm_pagato2cambio DECIMAL DEFAULT 0,
    tm_pagato2v DECIMAL DEFAULT 0,
    tm_pagato2valu INTEGER DEFAULT 0,
    tm_progchiu INTEGER DEFAULT 0,
    tm_retail TEXT DEFAULT 'N',
    tm_scostp DECIMAL DEFAULT 0,
    PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc)
);

CREATE TABLE movmag (
    codditt TEXT DEFAULT ' ',
    mm_tipork TEXT DEFAULT ' ',
    mm_anno INTEGER DEFAULT 0,
    mm_serie TEXT DEFAULT ' ',
    mm_numdoc INTEGER DEFAULT 0,
    mm_riga INTEGER DEFAULT 0,
    mm_acanno INTEGER DEFAULT 0,
    mm_acnum INTEGER DEFAULT 0,
    mm_acserie TEXT DEFAULT ' ',
    mm_actipo TEXT DEFAULT ' ',
    mm_causale INTEGER DEFAULT 0,
    mm_causale2 INTEGER DEFAULT 0,
    mm_ccanno INTEGER DEFAULT 0,
    mm_ccnum INTEGER DEFAULT 0,
    mm_ccriga INTEGER DEFAULT 0,
    mm_ccserie TEXT DEFAULT ' ',
    mm_cctipo TEXT DEFAULT ' ',
    mm_clanno INTEGER DEFAULT 0,
    mm_clnum INTEGER DEFAULT 0,
    mm_clriga INTEGER DEFAULT 0,
    mm_clserie TEXT DEFAULT ' ',
    mm_cltipo TEXT DEFAULT ' ',
    mm_codart TEXT DEFAULT ' ',
    mm_codcena INTEGER DEFAULT 0,
    mm_codcfam TEXT DEFAULT ' ',
    mm_codclie TEXT DEFAULT ' ',
    mm_coddivi INTEGER DEFAULT 0,
    mm_codiva INTEGER DEFAULT 0,
    mm_codnomc TEXT DEFAULT ' ',
    mm_codrepc TEXT DEFAULT ' ',
    mm_codrepr1 INTEGER DEFAULT 0,
    mm_codrepr1out INTEGER DEFAULT 0,
    mm_codrepr2 INTEGER DEFAULT 0,
    mm_codrepr2out INTEGER DEFAULT 0,
    mm_codrepr3 INTEGER DEFAULT 0,
    mm_codrepr3out INTEGER DEFAULT 0,
    mm_codrepr4 INTEGER DEFAULT 0,
    mm_codrepr4out INTEGER DEFAULT 0,
    mm_codrepr5 INTEGER DEFAULT 0,
    mm_codrepr5out INTEGER DEFAULT 0,
    mm_codrepr6 INTEGER DEFAULT 0,
    mm_codrepr6out INTEGER DEFAULT 0,
    mm_codtpro INTEGER DEFAULT 0,
    mm_coldisimp DECIMAL DEFAULT 0,
    mm_colli DECIMAL DEFAULT 0,
    mm_commeca INTEGER DEFAULT 0,
    mm_commen INTEGER DEFAULT 0,
    mm_contocontr INTEGER DEFAULT 0,
    mm_controp INTEGER DEFAULT 0,
    mm_cvanno INTEGER DEFAULT 0,
    mm_cvnum INTEGER DEFAULT 0,
    mm_cvriga INTEGER DEFAULT 0,
    mm_cvserie TEXT DEFAULT ' ',
    mm_cvtipo TEXT DEFAULT ' ',
    mm_datfin DATETIME,
    mm_datini DATETIME,
    mm_descr TEXT DEFAULT ' ',
    mm_desint TEXT DEFAULT ' ',
    mm_fase INTEGER DEFAULT 0,
    mm_flcom TEXT DEFAULT 'N',
    mm_flkit TEXT DEFAULT ' ',
    mm_flprov1mod TEXT DEFAULT 'N',
    mm_flprov2mod TEXT DEFAULT 'N',
    mm_flprzmod TEXT DEFAULT 'N',
    mm_flprznet TEXT DEFAULT 'N',
    mm_flsc1mod TEXT DEFAULT 'N',
    mm_flsc2mod TEXT DEFAULT 'N',
    mm_flsc3mod TEXT DEFAULT 'N',
    mm_flsc4mod TEXT DEFAULT 'N',
    mm_flsc5mod TEXT DEFAULT 'N',
    mm_flsc6mod TEXT DEFAULT 'N',
    mm_flstat TEXT DEFAULT 'N',
    mm_ktriga INTEGER DEFAULT 0,
    mm_lotto INTEGER DEFAULT 0,
    mm_magaz INTEGER DEFAULT 0,
    mm_magaz2 INTEGER DEFAULT 0,
    mm_matric TEXT DEFAULT ' ',
    mm_misura1 DECIMAL DEFAULT 0,
    mm_misura2 DECIMAL DEFAULT 0,
    mm_misura3 DECIMAL DEFAULT 0,
    mm_note TEXT DEFAULT ' ',
    mm_npanno INTEGER DEFAULT 0,
    mm_npcoldis DECIMAL DEFAULT 0,
    mm_npnum INTEGER DEFAULT 0,
    mm_npqtadis DECIMAL DEFAULT 0,
    mm_nprcoleva DECIMAL DEFAULT 0,
    mm_nprflevas TEXT DEFAULT 'C',
    mm_npriga INTEGER DEFAULT 0,
    mm_nprquae DECIMAL DEFAULT 0,
    mm_nprquaeva DECIMAL DEFAULT 0,
    mm_nprvalore DECIMAL DEFAULT 0,
    mm_nprvalorev DECIMAL DEFAULT 0,
    mm_npsalcon TEXT DEFAULT 'C',
    mm_npserie TEXT DEFAULT ' ',
    mm_nptipo TEXT DEFAULT ' ',
    mm_npvaldis DECIMAL DEFAULT 0,
    mm_npvaldisv DECIMAL DEFAULT 0,
    mm_numpac DECIMAL DEFAULT 0,
    mm_numpacv DECIMAL DEFAULT 0,
    mm_numpex DECIMAL DEFAULT 0,
    mm_oranno INTEGER DEFAULT 0,
    mm_ornum INTEGER DEFAULT 0,
    mm_orriga INTEGER DEFAULT 0,
    mm_orserie TEXT DEFAULT ' ',
    mm_ortipo TEXT DEFAULT ' ',
    mm_percvst DECIMAL DEFAULT 0,
    mm_perqta DECIMAL DEFAULT 1,
    mm_pmqtadis DECIMAL DEFAULT 0,
    mm_pmsalcon TEXT DEFAULT 'C',
    mm_pmtaskid INTEGER DEFAULT 0,
    mm_pmvaldis DECIMAL DEFAULT 0,
    mm_pranno INTEGER DEFAULT 0,
    mm_prelist DECIMAL DEFAULT 0,
    mm_preziva DECIMAL DEFAULT 0,
    mm_prezivav DECIMAL DEFAULT 0,
    mm_prezvalc DECIMAL DEFAULT 0,
    mm_prezzo DECIMAL DEFAULT 0,
    mm_prnum INTEGER DEFAULT 0,
    mm_proorig TEXT DEFAULT ' ',
    mm_prov1percdiff DECIMAL DEFAULT 0,
    mm_prov2percdiff DECIMAL DEFAULT 0,
    mm_provv DECIMAL DEFAULT 0,
    mm_provv2 DECIMAL DEFAULT 0,
    mm_prriga INTEGER DEFAULT 0,
    mm_prserie TEXT DEFAULT ' ',
    mm_prtipo TEXT DEFAULT ' ',
    mm_qtadis DECIMAL DEFAULT 0,
    mm_qtadisimp DECIMAL DEFAULT 0,
    mm_quant DECIMAL DEFAULT 0,
    mm_salcon TEXT DEFAULT 'C',
    mm_scont1 DECIMAL DEFAULT 0,
    mm_scont2 DECIMAL DEFAULT 0,
    mm_scont3 DECIMAL DEFAULT 0,
    mm_scont4 DECIMAL DEFAULT 0,
    mm_scont5 DECIMAL DEFAULT 0,
    mm_scont6 DECIMAL DEFAULT 0,
    mm_scontp DECIMAL DEFAULT 0,
    mm_scontv DECIMAL DEFAULT 0,
    mm_scpercdiff DECIMAL DEFAULT 0,
    mm_stasino TEXT DEFAULT 'S',
    mm_subcommeca TEXT DEFAULT ' ',
    mm_tcindtagl INTEGER DEFAULT 0,
    mm_tctaglia TEXT DEFAULT ' ',
    mm_tiporiga TEXT DEFAULT ' ',
    mm_ubicaz TEXT DEFAULT ' ',
    mm_ultagg DATETIME,
    mm_ump TEXT DEFAULT ' ',
    mm_umprz TEXT DEFAULT ' ',
    mm_unmis TEXT DEFAULT ' ',
    mm_valdisimp DECIMAL DEFAULT 0,
    mm_valdisimpv DECIMAL DEFAULT 0,
    mm_valore DECIMAL DEFAULT 0,
    mm_valorev DECIMAL DEFAULT 0,
    mm_valstat DECIMAL DEFAULT 0,
    PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);

CREATE TABLE lavcent (
    codditt TEXT DEFAULT ' ',
    lce_tipork TEXT DEFAULT ' ',
    lce_anno INTEGER DEFAULT 0,
    lce_serie TEXT DEFAULT ' ',
    lce_numdoc INTEGER DEFAULT 0,
    lce_riga INTEGER DEFAULT 0,
    lce_rigaa INTEGER DEFAULT 0,
    lce_cmacora DECIMAL DEFAULT 0,
    lce_cmacoratt DECIMAL DEFAULT 0,
    lce_codart TEXT DEFAULT ' ',
    lce_codcena INTEGER DEFAULT 0,
    lce_codcent INTEGER DEFAULT 0,
    lce_codcfam TEXT DEFAULT ' ',
    lce_codcope TEXT DEFAULT ' ',
    lce_codlavo TEXT DEFAULT ' ',
    lce_commeca INTEGER DEFAULT 0,
    lce_contocontr INTEGER DEFAULT 0,
    lce_controp INTEGER DEFAULT 0,
    lce_flcom TEXT DEFAULT 'N',
    lce_flelab TEXT DEFAULT 'N',
    lce_flevas TEXT DEFAULT 'C',
    lce_ganno INTEGER DEFAULT 0,
    lce_gnumdoc INTEGER DEFAULT 0,
    lce_griga INTEGER DEFAULT 0,
    lce_grigaa INTEGER DEFAULT 0,
    lce_grqtaeva DECIMAL DEFAULT 0,
    lce_grqtaevasca DECIMAL DEFAULT 0,
    lce_grtatteva DECIMAL DEFAULT 0,
    lce_grteseeva DECIMAL DEFAULT 0,
    lce_gserie TEXT DEFAULT ' ',
    lce_gtipork TEXT DEFAULT ' ',
    lce_note TEXT DEFAULT ' ',
    lce_oranno INTEGER DEFAULT 0,
    lce_orfase INTEGER DEFAULT 0,
    lce_ornum INTEGER DEFAULT 0,
    lce_orriga INTEGER DEFAULT 0,
    lce_orserie TEXT DEFAULT ' ',
    lce_ortipo TEXT DEFAULT ' ',
    lce_pagaora DECIMAL DEFAULT 0,
    lce_pagaoratt DECIMAL DEFAULT 0,
    lce_qtadisimp DECIMAL DEFAULT 0,
    lce_qtaes DECIMAL DEFAULT 0,
    lce_qtascart DECIMAL DEFAULT 0,
    lce_start DATETIME,
    lce_stop DATETIME,
    lce_subcommeca TEXT DEFAULT ' ',
    lce_tempatte DECIMAL DEFAULT 0,
    lce_tempattees DECIMAL DEFAULT 0,
    lce_tempese DECIMAL DEFAULT 0,
    lce_tempesees DECIMAL DEFAULT 0,
    lce_unlav TEXT DEFAULT ' ',
    lce_valmo DECIMAL DEFAULT 0,
    lce_valore DECIMAL DEFAULT 0,
    lce_valorev DECIMAL DEFAULT 0,
    PRIMARY KEY (codditt, lce_tipork, lce_anno, lce_serie, lce_numdoc, lce_riga, lce_rigaa)
);

-- Work centres (lce_codcent) with their warehouse, which the processing rows are loaded with (xx_magterz).
CREATE TABLE tabcent (
    codditt TEXT DEFAULT ' ',
    tb_codcent INTEGER DEFAULT 0,
    tb_magterz INTEGER DEFAULT 0,
    PRIMARY KEY (codditt, tb_codcent)
);

CREATE TABLE movcla (
    codditt TEXT DEFAULT ' ',
    mc_carscar INTEGER DEFAULT 0,
    mc_coefcons DECIMAL DEFAULT 0,
    mc_inanno INTEGER DEFAULT 0,
    mc_incodart TEXT DEFAULT ' ',
    mc_incolli DECIMAL DEFAULT 0,
    mc_innum INTEGER DEFAULT 0,
    mc_inquant DECIMAL DEFAULT 0,
    mc_inriga INTEGER DEFAULT 0,
    mc_inserie TEXT DEFAULT ' ',
    mc_intipo TEXT DEFAULT ' ',
    mc_note TEXT,
    mc_ouanno INTEGER DEFAULT 0,
    mc_oucodart TEXT DEFAULT ' ',
    mc_oucolli DECIMAL DEFAULT 0,
    mc_ounum INTEGER DEFAULT 0,
    mc_ouquant DECIMAL DEFAULT 0,
    mc_ouriga INTEGER DEFAULT 0,
    mc_ouserie TEXT DEFAULT ' ',
    mc_outipo TEXT DEFAULT ' '
);

CREATE TABLE movmatr (
    codditt TEXT DEFAULT ' ',
    mma_tipork TEXT DEFAULT ' ',
    mma_anno INTEGER DEFAULT 0,
    mma_serie TEXT DEFAULT ' ',
    mma_numdoc INTEGER DEFAULT 0,
    mma_riga INTEGER DEFAULT 0,
    mma_rigaa INTEGER DEFAULT 0,
    mma_matric TEXT DEFAULT ' ',
    mma_quant DECIMAL DEFAULT 0,
    mma_note TEXT,
    PRIMARY KEY (codditt, mma_tipork, mma_anno, mma_serie, mma_numdoc, mma_riga, mma_rigaa)
);

CREATE TABLE movcona (
    codditt TEXT DEFAULT ' ',
    mma_tipork TEXT DEFAULT ' ',
    mma_anno INTEGER DEFAULT 0,
    mma_serie TEXT DEFAULT ' ',
    mma_numdoc INTEGER DEFAULT 0,
    mma_riga INTEGER DEFAULT 0,
    mma_rigaa INTEGER DEFAULT 0,
    mma_codart TEXT DEFAULT ' ',
    mma_quant DECIMAL DEFAULT 0,
    mma_prezzo DECIMAL DEFAULT 0,
    mma_prezval DECIMAL DEFAULT 0,
    mma_perescon DECIMAL DEFAULT 0,
    mma_perqta DECIMAL DEFAULT 1,
    mma_composiz TEXT DEFAULT ' ',
    mma_note TEXT,
    PRIMARY KEY (codditt, mma_tipork, mma_anno, mma_serie, mma_numdoc, mma_riga, mma_rigaa)
);

CREATE TABLE schetrasp (
    codditt TEXT DEFAULT ' ',
    sct_tipork TEXT DEFAULT ' ',
    sct_anno INTEGER DEFAULT 0,
    sct_serie TEXT DEFAULT ' ',
    sct_numdoc INTEGER DEFAULT 0,
    PRIMARY KEY (codditt, sct_tipork, sct_anno, sct_serie, sct_numdoc)
);

-- open/new (entity): the documents that the entities have open (DocumentLockAdd / Check /
-- Remove). dl_sessione is the entity holding the lock; dl_doccorr 'S' marks the document it has
-- open, 'N' another document it works on (the orders and picking notes it evades).
CREATE TABLE doclock (
    codditt TEXT DEFAULT ' ',
    dl_tipork TEXT DEFAULT ' ',
    dl_anno INTEGER DEFAULT 0,
    dl_serie TEXT DEFAULT ' ',
    dl_numdoc INTEGER DEFAULT 0,
    dl_riga INTEGER DEFAULT 0,
    dl_sessione TEXT DEFAULT ' ',
    dl_doccorr TEXT DEFAULT 'N',
    dl_opnome TEXT DEFAULT ' ',
    dl_datora DATETIME,
    PRIMARY KEY (codditt, dl_tipork, dl_anno, dl_serie, dl_numdoc, dl_riga, dl_sessione)
);

-- Code tables looked up by ValCodiceDb. Company data carries codditt; the TAB* tables are shared
-- by every company.
CREATE TABLE anagra (
    codditt TEXT DEFAULT ' ',
    an_conto INTEGER DEFAULT 0,
    an_tipo TEXT DEFAULT ' ',
    an_descr1 TEXT DEFAULT ' ',
    an_descr2 TEXT DEFAULT ' ',
    an_indir TEXT DEFAULT ' ',
    an_cap TEXT DEFAULT ' ',
    an_citta TEXT DEFAULT ' ',
    an_prov TEXT DEFAULT ' ',
    an_stato TEXT DEFAULT ' ',
    an_paepag TEXT DEFAULT ' ',
    an_agcontrop INTEGER DEFAULT 0,
    an_blocco TEXT DEFAULT 'N',
    an_claprov INTEGER DEFAULT 0,
    an_clascon INTEGER DEFAULT 0,
    an_codling INTEGER DEFAULT 0,
    an_codntra INTEGER DEFAULT 0,
    an_codpag INTEGER DEFAULT 0,
    an_codpagadet INTEGER DEFAULT 0,
    an_gescon TEXT DEFAULT 'N',
    an_perescon DECIMAL DEFAULT 0,
    an_scaden TEXT DEFAULT 'N',
    an_listino INTEGER DEFAULT 0,
    an_sconto1 DECIMAL DEFAULT 0,
    an_sconto2 DECIMAL DEFAULT 0,
    an_privato TEXT DEFAULT 'N',
    an_flrifboi TEXT DEFAULT 'N',
    an_fido DECIMAL DEFAULT 0,
    PRIMARY KEY (codditt, an_conto)
);

CREATE TABLE artico (
    codditt TEXT DEFAULT ' ',
    ar_codart TEXT DEFAULT ' ',
    ar_descr TEXT DEFAULT ' ',
    ar_unmis TEXT DEFAULT ' ',
    ar_tipo TEXT DEFAULT ' ',
    ar_codiva INTEGER DEFAULT 0,
    ar_clascon INTEGER DEFAULT 0,
    ar_sotgru INTEGER DEFAULT 0,
    ar_codtagl INTEGER DEFAULT 0,
    ar_perqta DECIMAL DEFAULT 1,
    ar_deterior TEXT DEFAULT 'N',
    ar_gescomm TEXT DEFAULT 'N',
    ar_gescon TEXT DEFAULT 'N',
    ar_gesfasi TEXT DEFAULT 'N',
    ar_stainv TEXT DEFAULT 'S',
    ar_prorig TEXT DEFAULT ' ',
    ar_paeorig TEXT DEFAULT ' ',
    ar_unmis2 TEXT DEFAULT ' ',
    ar_conver2 DECIMAL DEFAULT 0,
    PRIMARY KEY (codditt, ar_codart)
);

CREATE TABLE tabcaum (
    tb_codcaum INTEGER PRIMARY KEY,
    tb_descaum TEXT DEFAULT ' ',
    tb_tipcaum TEXT DEFAULT ' ',
    tb_testci TEXT DEFAULT ' ',
    tb_causec INTEGER DEFAULT 0,
    tb_codcacadd INTEGER DEFAULT 0,
    tb_codcacalv INTEGER DEFAULT 0,
    tb_esist INTEGER DEFAULT 0,
    tb_carfor INTEGER DEFAULT 0,
    tb_carpro INTEGER DEFAULT 0,
    tb_carvar INTEGER DEFAULT 0,
    tb_rescli INTEGER DEFAULT 0,
    tb_resfor INTEGER DEFAULT 0,
    tb_scacli INTEGER DEFAULT 0,
    tb_scapro INTEGER DEFAULT 0,
    tb_scavar INTEGER DEFAULT 0,
    tb_giaini INTEGER DEFAULT 0,
    tb_valoriz INTEGER DEFAULT 0,
    tb_vcarfor INTEGER DEFAULT 0,
    tb_vcarpro INTEGER DEFAULT 0,
    tb_vcarvar INTEGER DEFAULT 0,
    tb_vrescli INTEGER DEFAULT 0,
    tb_vresfor INTEGER DEFAULT 0,
    tb_vscacli INTEGER DEFAULT 0,
    tb_vscapro INTEGER DEFAULT 0,
    tb_vscavar INTEGER DEFAULT 0,
    tb_vgiaini INTEGER DEFAULT 0,
    tb_vvaloriz INTEGER DEFAULT 0,
    tb_ultcos TEXT DEFAULT 'N',
    tb_ultpre TEXT DEFAULT 'N',
    tb_dtulcar TEXT DEFAULT 'N',
    tb_dtulsca TEXT DEFAULT 'N'
);

CREATE TABLE tabpaga (
    tb_codpaga INTEGER PRIMARY KEY,
    tb_despaga TEXT DEFAULT ' ',
    tb_tippaga INTEGER DEFAULT 0, -- 1 Ri.Ba., 2 tratta, 3 rimessa diretta, 4 bonifico, 5 contanti
    tb_numrate INTEGER DEFAULT 1,
    tb_decpaga INTEGER DEFAULT 1, -- a due date falls: 1 on its day, 2 at the end of its month
    tb_ggprimarata INTEGER DEFAULT 0, -- days to the first due date
    tb_ggtrarate INTEGER DEFAULT 30 -- days between due dates
);

CREATE TABLE tabciva (
    tb_codciva INTEGER PRIMARY KEY,
    tb_desciva TEXT DEFAULT ' ',
    tb_aliq DECIMAL DEFAULT 0
);

CREATE TABLE tabtpbf (
    tb_codtpbf INTEGER PRIMARY KEY,
    tb_destpbf TEXT DEFAULT ' ',
    tb_flacconto TEXT DEFAULT 'N', -- 'S' advance document, 'E' document that deducts advances
    tb_tprofor TEXT DEFAULT 'N', -- 'S' return type: orders imported do not change it
    tb_new506 TEXT DEFAULT 'N', -- 'S': evading a production commitment takes causale tb_tcauscap
    tb_tcauscap INTEGER DEFAULT 0,
    tb_flresocl TEXT DEFAULT ' ', -- 'S' invoice follows, 'F' invoice / fiscal receipt follows
    tb_prestserv TEXT DEFAULT 'N', -- 'S' supply of services
    tb_fattextrc TEXT DEFAULT 'N', -- 'S' extra-EU type: a received document needs a VAT exemption code
    tb_magaz INTEGER DEFAULT 0, -- the warehouse of its documents
    tb_magimp INTEGER DEFAULT 0 -- the commitment warehouse of its documents
);

-- Sales options: one row, read by the fixed code 1.
CREATE TABLE tabpeve (
    tb_codpeve INTEGER PRIMARY KEY,
    tb_ivainc INTEGER DEFAULT 0,
    tb_ivainc2 INTEGER DEFAULT 0,
    tb_ivainc3 INTEGER DEFAULT 0,
    tb_dtfineinc2 DATETIME,
    tb_dtfineinc3 DATETIME,
    tb_iva15 INTEGER DEFAULT 0,
    tb_tipobf INTEGER DEFAULT 0,
    tb_datora TEXT DEFAULT 'N'
);
CREATE TABLE tabpeac (
    tb_codpeac INTEGER PRIMARY KEY,
    tb_ivainc INTEGER DEFAULT 0,
    tb_ivainc2 INTEGER DEFAULT 0,
    tb_ivainc3 INTEGER DEFAULT 0,
    tb_dtfineinc2 DATETIME,
    tb_dtfineinc3 DATETIME,
    tb_iva15 INTEGER DEFAULT 0,
    tb_tipobf INTEGER DEFAULT 0,
    tb_scapro INTEGER DEFAULT 0
);
INSERT INTO tabpeve (tb_codpeve) VALUES (1);
INSERT INTO tabpeac (tb_codpeac) VALUES (1);

-- Currencies: code 0 is the account currency. tb_ndec: decimals of amounts; tb_ndecpu: of unit prices.
CREATE TABLE tabvalu (
    tb_codvalu INTEGER PRIMARY KEY,
    tb_desvalu TEXT DEFAULT ' ',
    tb_ndec INTEGER DEFAULT 2,
    tb_ndecpu INTEGER DEFAULT 5
);
INSERT INTO tabvalu (tb_codvalu, tb_desvalu, tb_ndec, tb_ndecpu) VALUES (0, 'EURO', 2, 5);

-- Accounting years of a company (escomp) with the dates they cover.
CREATE TABLE tabesco (
    codditt TEXT DEFAULT ' ',
    tb_codesco INTEGER DEFAULT 0,
    tb_dtineser DATETIME,
    tb_dtfieser DATETIME,
    tb_flca2 TEXT DEFAULT 'N',
    PRIMARY KEY (codditt, tb_codesco)
);

-- Company accounting data (one row per company, code = codditt).
CREATE TABLE anaditac (
    codditt TEXT PRIMARY KEY,
    ac_flgiobol TEXT DEFAULT 'S',
    ac_flrifboi TEXT DEFAULT 'N' -- 'S' the company manages economic periods: rows need a valid competence period
);

CREATE TABLE tabanaz (
    codditt TEXT PRIMARY KEY,
    tb_escomp INTEGER DEFAULT 0,
    tb_dtullg DATETIME,
    tb_rgullg INTEGER DEFAULT 0,
    tb_dtullgp DATETIME,
    tb_rgullgp INTEGER DEFAULT 0,
    tb_dtulaca DATETIME,
    tb_dtulap DATETIME, -- last update of the stock progressives: no new document on or before it
    tb_conclpriv INTEGER DEFAULT 0, -- the generic private customer's account
    tb_lottonew TEXT DEFAULT 'N' -- 'S' alphanumeric lots
);

CREATE TABLE barcode (
    codditt TEXT DEFAULT ' ',
    bc_code TEXT DEFAULT ' ',
    bc_codart TEXT DEFAULT ' ',
    PRIMARY KEY (codditt, bc_code)
);

CREATE TABLE codarfo (
    codditt TEXT DEFAULT ' ',
    caf_conto INTEGER DEFAULT 0,
    caf_codart TEXT DEFAULT ' ',
    caf_codarfo TEXT DEFAULT ' ',
    PRIMARY KEY (codditt, caf_conto, caf_codart)
);

-- Options (GetSettingBus / GetSettingBusDitt). codditt ' ' holds the options of every company;
-- rg_tipodoc ' ' the options that are not per document type. A missing row gives the default.
CREATE TABLE registro (
    codditt TEXT DEFAULT ' ',
    rg_programma TEXT COLLATE NOCASE,
    rg_sezione TEXT COLLATE NOCASE,
    rg_sottosez TEXT COLLATE NOCASE,
    rg_nome TEXT COLLATE NOCASE,
    rg_tipodoc TEXT DEFAULT ' ',
    rg_valore TEXT DEFAULT ' ',
    PRIMARY KEY (codditt, rg_programma, rg_sezione, rg_sottosez, rg_nome, rg_tipodoc)
);

-- Numbering (LegNuma): the last number used per type, series and year (tb_numcodl). A
-- numbering also names the VAT register and alphabetic part of the protocol of its documents
-- (tb_nregiva, tb_alfpro) and marks the series of figurative invoices (tb_fattfigur 'S').
CREATE TABLE tabnuma (
    codditt TEXT DEFAULT ' ',
    tb_numtipo TEXT DEFAULT ' ',
    tb_numserie TEXT DEFAULT ' ',
    tb_numcodl INTEGER DEFAULT 0,
    tb_numprog INTEGER DEFAULT 0,
    tb_nregiva INTEGER DEFAULT 0,
    tb_alfpro TEXT DEFAULT ' ',
    tb_fattfigur TEXT DEFAULT 'N',
    PRIMARY KEY (codditt, tb_numtipo, tb_numserie, tb_numcodl)
);

-- Document types and series that have a bill/invoice type (option SoloSerieInTRKTPBF).
CREATE TABLE trktpbf (
    codditt TEXT DEFAULT ' ',
    tk_tipork TEXT DEFAULT ' ',
    tk_serie TEXT DEFAULT ' ',
    tk_codtpbf INTEGER DEFAULT 0,
    PRIMARY KEY (codditt, tk_tipork, tk_serie, tk_codtpbf)
);

-- Production loads recorded in the processing progress.
CREATE TABLE avlavp (
    codditt TEXT DEFAULT ' ',
    av_tipork TEXT DEFAULT ' ',
    av_anno INTEGER DEFAULT 0,
    av_serie TEXT DEFAULT ' ',
    av_numdoc INTEGER DEFAULT 0,
    av_riga INTEGER DEFAULT 0,
    av_rigaa INTEGER DEFAULT 0
);

-- Documents already extracted into the Intrastat movements.
CREATE TABLE movintra (
    codditt TEXT DEFAULT ' ',
    mi_tipork TEXT DEFAULT ' ',
    mi_anno INTEGER DEFAULT 0,
    mi_serie TEXT DEFAULT ' ',
    mi_numdoc INTEGER DEFAULT 0
);

-- Pickings and their state (tb_chiuso).
CREATE TABLE tabpick (
    codditt TEXT DEFAULT ' ',
    tb_idpick INTEGER DEFAULT 0,
    tb_chiuso TEXT DEFAULT 'G',
    PRIMARY KEY (codditt, tb_idpick)
);

-- Accounting postings already in a printed register.
CREATE TABLE tabduri (
    codditt TEXT DEFAULT ' ',
    tb_datreg DATETIME,
    tb_numreg INTEGER DEFAULT 0
);

-- save (entity): accounting registrations and their due dates (the checks before a posted
-- document is deleted, the customer's credit), the alert queue, and the groups that re-map a
-- company offset account for the customers of a group (an_agcontrop).
CREATE TABLE prinot (
    codditt TEXT DEFAULT ' ',
    pn_datreg DATETIME,
    pn_numreg INTEGER DEFAULT 0,
    pn_imponib DECIMAL DEFAULT 0,
    pn_dianno INTEGER DEFAULT 0,
    pn_dinumero INTEGER DEFAULT 0,
    pn_riga INTEGER DEFAULT 0,
    pn_conto INTEGER DEFAULT 0,
    pn_darave TEXT DEFAULT 'D',
    pn_importo DECIMAL DEFAULT 0,
    pn_codiva INTEGER DEFAULT 0,
    pn_escomp INTEGER DEFAULT 0,
    pn_tipork TEXT DEFAULT ' ',
    pn_anno INTEGER DEFAULT 0,
    pn_serie TEXT DEFAULT ' ',
    pn_numdoc INTEGER DEFAULT 0
);

CREATE TABLE scaden (
    codditt TEXT DEFAULT ' ',
    sc_conto INTEGER DEFAULT 0,
    sc_datreg DATETIME,
    sc_numreg INTEGER DEFAULT 0,
    sc_annpar INTEGER DEFAULT 0,
    sc_alfpar TEXT DEFAULT ' ',
    sc_numpar INTEGER DEFAULT 0,
    sc_numrata INTEGER DEFAULT 0,
    sc_importo DECIMAL DEFAULT 0,
    sc_tippaga INTEGER DEFAULT 0,
    sc_insolu TEXT DEFAULT 'N',
    sc_flsaldato TEXT DEFAULT 'N',
    sc_dtsaldato DATETIME,
    sc_rgsaldato INTEGER DEFAULT 0,
    sc_codincdiff INTEGER DEFAULT 0
);

CREATE TABLE alert (
    codditt TEXT DEFAULT ' ',
    al_prog TEXT DEFAULT ' ',
    al_evento INTEGER DEFAULT 0,
    al_msg TEXT DEFAULT ' ',
    al_opnome TEXT DEFAULT ' ',
    al_ultagg DATETIME
);

CREATE TABLE tabagco (
    tb_codagco INTEGER DEFAULT 0,
    tb_codcove INTEGER DEFAULT 0,
    tb_covagg INTEGER DEFAULT 0,
    PRIMARY KEY (tb_codagco, tb_codcove)
);

-- General-ledger options: one row, read by the fixed code 1. The effects account (tb_coneff, or
-- the account of counterpart tb_contreff) settles the bills a deleted document gives back.
CREATE TABLE tabpecg (
    tb_codpecg INTEGER PRIMARY KEY,
    tb_contreff INTEGER DEFAULT 0,
    tb_coneff INTEGER DEFAULT 0,
    tb_conivav INTEGER DEFAULT 0, -- VAT account of sales (posting of issued documents)
    tb_conivaa INTEGER DEFAULT 0 -- VAT account of purchases (posting of received documents)
);
INSERT INTO tabpecg (tb_codpecg) VALUES (1);

-- importord: orders (headers testord, rows movord, size quantities movordtc), the phases of
-- production order rows (attivit) with the costs of their work (assolav), and the project tasks
-- (tasks) with their progress records (proeseb) and the work copy of those (ttproesec).
-- mo_quaeva / mo_coleva: quantity and packages evaded so far; mo_flevas 'C' open, 'S' evaded.
-- mo_rigaor: on a production commitment ("Y"), the row of the production order it belongs to.
CREATE TABLE testord (
    codditt TEXT DEFAULT ' ',
    td_tipork TEXT DEFAULT ' ',
    td_anno INTEGER DEFAULT 0,
    td_serie TEXT DEFAULT ' ',
    td_numord INTEGER DEFAULT 0,
    td_abbuono DECIMAL DEFAULT 0,
    td_abbuonov DECIMAL DEFAULT 0,
    td_abi INTEGER DEFAULT 0,
    td_acuradi TEXT DEFAULT ' ',
    td_annotco INTEGER DEFAULT 0,
    td_aspetto TEXT DEFAULT ' ',
    td_banc1 TEXT DEFAULT ' ',
    td_banc2 TEXT DEFAULT ' ',
    td_blocco TEXT DEFAULT 'N',
    td_cab INTEGER DEFAULT 0,
    td_cambio DECIMAL DEFAULT 0,
    td_caustra TEXT DEFAULT ' ',
    td_cig TEXT DEFAULT ' ',
    td_codagen INTEGER DEFAULT 0,
    td_codagen2 INTEGER DEFAULT 0,
    td_codaspe TEXT DEFAULT ' ',
    td_codbanc INTEGER DEFAULT 0,
    td_codcena INTEGER DEFAULT 0,
    td_codcfam TEXT DEFAULT ' ',
    td_codchia INTEGER DEFAULT 0,
    td_codcli INTEGER DEFAULT 0,
    td_coddest INTEGER DEFAULT 0,
    td_coddest2 INTEGER DEFAULT 0,
    td_coddivi INTEGER DEFAULT 0,
    td_codese INTEGER DEFAULT 0,
    td_codpaga INTEGER DEFAULT 0,
    td_codstag INTEGER DEFAULT 0,
    td_commeca INTEGER DEFAULT 0,
    td_contfatt INTEGER DEFAULT 0,
    td_conto INTEGER DEFAULT 0,
    td_controp INTEGER DEFAULT 0,
    td_cup TEXT DEFAULT ' ',
    td_datapag DATETIME,
    td_datord DATETIME,
    td_flspinc TEXT DEFAULT ' ',
    td_listino INTEGER DEFAULT 0,
    td_magaz INTEGER DEFAULT 0,
    td_magaz2 INTEGER DEFAULT 0,
    td_magimp INTEGER DEFAULT 0,
    td_note TEXT DEFAULT ' ',
    td_pagato DECIMAL DEFAULT 0,
    td_pagatov DECIMAL DEFAULT 0,
    td_porto TEXT DEFAULT ' ',
    td_riferim TEXT DEFAULT ' ',
    td_riferimpa TEXT DEFAULT ' ',
    td_scont1 DECIMAL DEFAULT 0,
    td_scont2 DECIMAL DEFAULT 0,
    td_scopag DECIMAL DEFAULT 0,
    td_scorpo TEXT DEFAULT ' ',
    td_speacc DECIMAL DEFAULT 0,
    td_speaccv DECIMAL DEFAULT 0,
    td_speimb DECIMAL DEFAULT 0,
    td_speimbv DECIMAL DEFAULT 0,
    td_subcommeca TEXT DEFAULT ' ',
    td_tipobf INTEGER DEFAULT 0,
    td_valuta INTEGER DEFAULT 0,
    td_vettor INTEGER DEFAULT 0,
    td_vettor2 INTEGER DEFAULT 0,
    PRIMARY KEY (codditt, td_tipork, td_anno, td_serie, td_numord)
);

CREATE TABLE movord (
    codditt TEXT DEFAULT ' ',
    mo_tipork TEXT DEFAULT ' ',
    mo_anno INTEGER DEFAULT 0,
    mo_serie TEXT DEFAULT ' ',
    mo_numord INTEGER DEFAULT 0,
    mo_riga INTEGER DEFAULT 0,
    mo_codart TEXT DEFAULT ' ',
    mo_codcena INTEGER DEFAULT 0,
    mo_codcfam TEXT DEFAULT ' ',
    mo_codclie TEXT DEFAULT ' ',
    mo_coddivi INTEGER DEFAULT 0,
    mo_codiva INTEGER DEFAULT 0,
    mo_codrepr1 INTEGER DEFAULT 0,
    mo_codrepr1out INTEGER DEFAULT 0,
    mo_codrepr2 INTEGER DEFAULT 0,
    mo_codrepr2out INTEGER DEFAULT 0,
    mo_codrepr3 INTEGER DEFAULT 0,
    mo_codrepr3out INTEGER DEFAULT 0,
    mo_codrepr4 INTEGER DEFAULT 0,
    mo_codrepr4out INTEGER DEFAULT 0,
    mo_codrepr5 INTEGER DEFAULT 0,
    mo_codrepr5out INTEGER DEFAULT 0,
    mo_codrepr6 INTEGER DEFAULT 0,
    mo_codrepr6out INTEGER DEFAULT 0,
    mo_codtpro INTEGER DEFAULT 0,
    mo_coleva DECIMAL DEFAULT 0,
    mo_colli DECIMAL DEFAULT 0,
    mo_colpre DECIMAL DEFAULT 0,
    mo_commeca INTEGER DEFAULT 0,
    mo_commen INTEGER DEFAULT 0,
    mo_controp INTEGER DEFAULT 0,
    mo_datfin DATETIME,
    mo_datini DATETIME,
    mo_descr TEXT DEFAULT ' ',
    mo_desint TEXT DEFAULT ' ',
    mo_fase INTEGER DEFAULT 0,
    mo_flevapre TEXT DEFAULT 'N',
    mo_flevas TEXT DEFAULT 'C',
    mo_flkit TEXT DEFAULT ' ',
    mo_flprov1mod TEXT DEFAULT ' ',
    mo_flprov2mod TEXT DEFAULT ' ',
    mo_flprzmod TEXT DEFAULT ' ',
    mo_flprznet TEXT DEFAULT ' ',
    mo_flsc1mod TEXT DEFAULT ' ',
    mo_flsc2mod TEXT DEFAULT ' ',
    mo_flsc3mod TEXT DEFAULT ' ',
    mo_flsc4mod TEXT DEFAULT ' ',
    mo_flsc5mod TEXT DEFAULT ' ',
    mo_flsc6mod TEXT DEFAULT ' ',
    mo_ktriga INTEGER DEFAULT 0,
    mo_lotto INTEGER DEFAULT 0,
    mo_magaz INTEGER DEFAULT 0,
    mo_magaz2 INTEGER DEFAULT 0,
    mo_matric TEXT DEFAULT ' ',
    mo_misura1 DECIMAL DEFAULT 0,
    mo_misura2 DECIMAL DEFAULT 0,
    mo_misura3 DECIMAL DEFAULT 0,
    mo_note TEXT DEFAULT ' ',
    mo_pmtaskid INTEGER DEFAULT 0,
    mo_prelist DECIMAL DEFAULT 0,
    mo_preziva DECIMAL DEFAULT 0,
    mo_prezivav DECIMAL DEFAULT 0,
    mo_prezvalc DECIMAL DEFAULT 0,
    mo_prezzo DECIMAL DEFAULT 0,
    mo_prov1percdiff DECIMAL DEFAULT 0,
    mo_prov2percdiff DECIMAL DEFAULT 0,
    mo_provv DECIMAL DEFAULT 0,
    mo_provv2 DECIMAL DEFAULT 0,
    mo_quaeva DECIMAL DEFAULT 0,
    mo_quant DECIMAL DEFAULT 0,
    mo_quapre DECIMAL DEFAULT 0,
    mo_ricimp TEXT DEFAULT ' ',
    mo_rigaor INTEGER DEFAULT 0,
    mo_scont1 DECIMAL DEFAULT 0,
    mo_scont2 DECIMAL DEFAULT 0,
    mo_scont3 DECIMAL DEFAULT 0,
    mo_scont4 DECIMAL DEFAULT 0,
    mo_scont5 DECIMAL DEFAULT 0,
    mo_scont6 DECIMAL DEFAULT 0,
    mo_scontp DECIMAL DEFAULT 0,
    mo_scpercdiff DECIMAL DEFAULT 0,
    mo_stasino TEXT DEFAULT 'S',
    mo_subcommeca TEXT DEFAULT ' ',
    mo_tcindtagl INTEGER DEFAULT 0,
    mo_tctaglia TEXT DEFAULT ' ',
    mo_tiporiga TEXT DEFAULT ' ',
    mo_ubicaz TEXT DEFAULT ' ',
    mo_ultagg DATETIME,
    mo_ump TEXT DEFAULT ' ',
    mo_umprz TEXT DEFAULT ' ',
    mo_unmis TEXT DEFAULT ' ',
    mo_valore DECIMAL DEFAULT 0,
    PRIMARY KEY (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga)
);

CREATE TABLE movordtc (
    codditt TEXT DEFAULT ' ',
    mo_tipork TEXT DEFAULT ' ',
    mo_anno INTEGER DEFAULT 0,
    mo_serie TEXT DEFAULT ' ',
    mo_numord INTEGER DEFAULT 0,
    mo_riga INTEGER DEFAULT 0,
    mo_quant01 DECIMAL DEFAULT 0,
    mo_quant02 DECIMAL DEFAULT 0,
    mo_quant03 DECIMAL DEFAULT 0,
    mo_quant04 DECIMAL DEFAULT 0,
    mo_quant05 DECIMAL DEFAULT 0,
    mo_quant06 DECIMAL DEFAULT 0,
    mo_quant07 DECIMAL DEFAULT 0,
    mo_quant08 DECIMAL DEFAULT 0,
    mo_quant09 DECIMAL DEFAULT 0,
    mo_quant10 DECIMAL DEFAULT 0,
    mo_quant11 DECIMAL DEFAULT 0,
    mo_quant12 DECIMAL DEFAULT 0,
    mo_quant13 DECIMAL DEFAULT 0,
    mo_quant14 DECIMAL DEFAULT 0,
    mo_quant15 DECIMAL DEFAULT 0,
    mo_quant16 DECIMAL DEFAULT 0,
    mo_quant17 DECIMAL DEFAULT 0,
    mo_quant18 DECIMAL DEFAULT 0,
    mo_quant19 DECIMAL DEFAULT 0,
    mo_quant20 DECIMAL DEFAULT 0,
    mo_quant21 DECIMAL DEFAULT 0,
    mo_quant22 DECIMAL DEFAULT 0,
    mo_quant23 DECIMAL DEFAULT 0,
    mo_quant24 DECIMAL DEFAULT 0,
    mo_quaeva01 DECIMAL DEFAULT 0,
    mo_quaeva02 DECIMAL DEFAULT 0,
    mo_quaeva03 DECIMAL DEFAULT 0,
    mo_quaeva04 DECIMAL DEFAULT 0,
    mo_quaeva05 DECIMAL DEFAULT 0,
    mo_quaeva06 DECIMAL DEFAULT 0,
    mo_quaeva07 DECIMAL DEFAULT 0,
    mo_quaeva08 DECIMAL DEFAULT 0,
    mo_quaeva09 DECIMAL DEFAULT 0,
    mo_quaeva10 DECIMAL DEFAULT 0,
    mo_quaeva11 DECIMAL DEFAULT 0,
    mo_quaeva12 DECIMAL DEFAULT 0,
    mo_quaeva13 DECIMAL DEFAULT 0,
    mo_quaeva14 DECIMAL DEFAULT 0,
    mo_quaeva15 DECIMAL DEFAULT 0,
    mo_quaeva16 DECIMAL DEFAULT 0,
    mo_quaeva17 DECIMAL DEFAULT 0,
    mo_quaeva18 DECIMAL DEFAULT 0,
    mo_quaeva19 DECIMAL DEFAULT 0,
    mo_quaeva20 DECIMAL DEFAULT 0,
    mo_quaeva21 DECIMAL DEFAULT 0,
    mo_quaeva22 DECIMAL DEFAULT 0,
    mo_quaeva23 DECIMAL DEFAULT 0,
    mo_quaeva24 DECIMAL DEFAULT 0,
    mo_quapre01 DECIMAL DEFAULT 0,
    mo_quapre02 DECIMAL DEFAULT 0,
    mo_quapre03 DECIMAL DEFAULT 0,
    mo_quapre04 DECIMAL DEFAULT 0,
    mo_quapre05 DECIMAL DEFAULT 0,
    mo_quapre06 DECIMAL DEFAULT 0,
    mo_quapre07 DECIMAL DEFAULT 0,
    mo_quapre08 DECIMAL DEFAULT 0,
    mo_quapre09 DECIMAL DEFAULT 0,
    mo_quapre10 DECIMAL DEFAULT 0,
    mo_quapre11 DECIMAL DEFAULT 0,
    mo_quapre12 DECIMAL DEFAULT 0,
    mo_quapre13 DECIMAL DEFAULT 0,
    mo_quapre14 DECIMAL DEFAULT 0,
    mo_quapre15 DECIMAL DEFAULT 0,
    mo_quapre16 DECIMAL DEFAULT 0,
    mo_quapre17 DECIMAL DEFAULT 0,
    mo_quapre18 DECIMAL DEFAULT 0,
    mo_quapre19 DECIMAL DEFAULT 0,
    mo_quapre20 DECIMAL DEFAULT 0,
    mo_quapre21 DECIMAL DEFAULT 0,
    mo_quapre22 DECIMAL DEFAULT 0,
    mo_quapre23 DECIMAL DEFAULT 0,
    mo_quapre24 DECIMAL DEFAULT 0,
    PRIMARY KEY (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga)
);

CREATE TABLE attivit (
    codditt TEXT DEFAULT ' ',
    at_tipork TEXT DEFAULT ' ',
    at_anno INTEGER DEFAULT 0,
    at_serie TEXT DEFAULT ' ',
    at_numord INTEGER DEFAULT 0,
    at_riga INTEGER DEFAULT 0,
    at_fase INTEGER DEFAULT 0,
    at_codlavo TEXT DEFAULT ' ',
    at_flevas TEXT DEFAULT 'C',
    at_note TEXT DEFAULT ' ',
    at_qtaes DECIMAL DEFAULT 0,
    at_qtapr DECIMAL DEFAULT 0,
    at_tempattees DECIMAL DEFAULT 0,
    at_tempattpr DECIMAL DEFAULT 0,
    at_tempesees DECIMAL DEFAULT 0,
    at_tempesepr DECIMAL DEFAULT 0,
    PRIMARY KEY (codditt, at_tipork, at_anno, at_serie, at_numord, at_riga, at_fase)
);

CREATE TABLE assolav (
    codditt TEXT DEFAULT ' ',
    as_codlavo TEXT DEFAULT ' ',
    as_codcent INTEGER DEFAULT 0,
    as_cmacora DECIMAL DEFAULT 0,
    as_cmacoratt DECIMAL DEFAULT 0,
    as_pagaora DECIMAL DEFAULT 0,
    as_pagaoratt DECIMAL DEFAULT 0,
    as_controp INTEGER DEFAULT 0,
    as_codcena INTEGER DEFAULT 0,
    PRIMARY KEY (codditt, as_codlavo)
);

CREATE TABLE tasks (
    codditt TEXT DEFAULT ' ',
    ta_commeca INTEGER DEFAULT 0,
    ta_taskid INTEGER DEFAULT 0,
    ta_codtask TEXT DEFAULT ' ',
    ta_darave TEXT DEFAULT ' ',
    ta_tiporeg TEXT DEFAULT ' ',
    ta_gestcost TEXT DEFAULT ' ',
    ta_prevgrup TEXT DEFAULT 'N',
    ta_grup TEXT DEFAULT 'N',
    ta_taskpadre INTEGER DEFAULT 0,
    ta_rilasciato TEXT DEFAULT 'N',
    ta_qtaprev DECIMAL DEFAULT 0,
    ta_costprev DECIMAL DEFAULT 0,
    PRIMARY KEY (codditt, ta_commeca, ta_taskid)
);

CREATE TABLE proeseb (
    codditt TEXT DEFAULT ' ',
    pe_commeca INTEGER DEFAULT 0,
    pe_taskid INTEGER DEFAULT 0,
    pe_tipork TEXT DEFAULT ' ',
    pe_anno INTEGER DEFAULT 0,
    pe_serie TEXT DEFAULT ' ',
    pe_numdoc INTEGER DEFAULT 0,
    pe_riga INTEGER DEFAULT 0,
    pe_datdoc DATETIME,
    pe_quant DECIMAL DEFAULT 0,
    pe_valore DECIMAL DEFAULT 0,
    pe_salcon TEXT DEFAULT ' '
);

CREATE TABLE ttproesec (
    codditt TEXT DEFAULT ' ',
    pe_instid INTEGER DEFAULT 0,
    pe_commeca INTEGER DEFAULT 0,
    pe_taskid INTEGER DEFAULT 0,
    pe_tipork TEXT DEFAULT ' ',
    pe_anno INTEGER DEFAULT 0,
    pe_serie TEXT DEFAULT ' ',
    pe_numdoc INTEGER DEFAULT 0,
    pe_riga INTEGER DEFAULT 0,
    pe_datdoc DATETIME,
    pe_quant DECIMAL DEFAULT 0,
    pe_valore DECIMAL DEFAULT 0,
    pe_salcon TEXT DEFAULT ' '
);

-- save (data): the tables that only the save's data layer (CLDVEBOLL) reads or writes.
-- Size quantities (01..24) of the document rows, written with the rows when sizes are kept.
CREATE TABLE movmagtc (
    codditt TEXT DEFAULT ' ',
    mm_tipork TEXT DEFAULT ' ',
    mm_anno INTEGER DEFAULT 0,
    mm_serie TEXT DEFAULT ' ',
    mm_numdoc INTEGER DEFAULT 0,
    mm_riga INTEGER DEFAULT 0,
    mm_quant01 DECIMAL DEFAULT 0,
    mm_quant02 DECIMAL DEFAULT 0,
    mm_quant03 DECIMAL DEFAULT 0,
    mm_quant04 DECIMAL DEFAULT 0,
    mm_quant05 DECIMAL DEFAULT 0,
    mm_quant06 DECIMAL DEFAULT 0,
    mm_quant07 DECIMAL DEFAULT 0,
    mm_quant08 DECIMAL DEFAULT 0,
    mm_quant09 DECIMAL DEFAULT 0,
    mm_quant10 DECIMAL DEFAULT 0,
    mm_quant11 DECIMAL DEFAULT 0,
    mm_quant12 DECIMAL DEFAULT 0,
    mm_quant13 DECIMAL DEFAULT 0,
    mm_quant14 DECIMAL DEFAULT 0,
    mm_quant15 DECIMAL DEFAULT 0,
    mm_quant16 DECIMAL DEFAULT 0,
    mm_quant17 DECIMAL DEFAULT 0,
    mm_quant18 DECIMAL DEFAULT 0,
    mm_quant19 DECIMAL DEFAULT 0,
    mm_quant20 DECIMAL DEFAULT 0,
    mm_quant21 DECIMAL DEFAULT 0,
    mm_quant22 DECIMAL DEFAULT 0,
    mm_quant23 DECIMAL DEFAULT 0,
    mm_quant24 DECIMAL DEFAULT 0,
    PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);

-- Inspection types, and the inspection plans by article/phase (account or causale 0: any).
CREATE TABLE tabtcon (
    codditt TEXT DEFAULT ' ',
    tb_codtcon INTEGER DEFAULT 0,
    PRIMARY KEY (codditt, tb_codtcon)
);

CREATE TABLE contrda (
    codditt TEXT DEFAULT ' ',
    cd_codart TEXT DEFAULT ' ',
    cd_fase INTEGER DEFAULT 0,
    cd_conto INTEGER DEFAULT 0,
    cd_causale INTEGER DEFAULT 0,
    cd_quaor INTEGER DEFAULT 0,
    cd_quapre INTEGER DEFAULT 0,
    cd_quaeva INTEGER DEFAULT 0,
    cd_quaorev INTEGER DEFAULT 0
);

-- Header discounts by total quantity, per account or (account 0) per discount class.
CREATE TABLE scoqta (
    codditt TEXT DEFAULT ' ',
    sq_conto INTEGER DEFAULT 0,
    sq_clascon INTEGER DEFAULT 0,
    sq_daqta DECIMAL DEFAULT 0,
    sq_datini DATETIME,
    sq_sconto1 DECIMAL DEFAULT 0,
    sq_sconto2 DECIMAL DEFAULT 0,
    sq_iva TEXT DEFAULT 'N'
);

-- Analytic accounting: cost centres with their type, and the analytic movements that a
-- document posted to general accounting.
CREATE TABLE tabcena (
    codditt TEXT DEFAULT ' ',
    tb_codcena INTEGER DEFAULT 0,
    tb_tipcena TEXT DEFAULT 'P',
    PRIMARY KEY (codditt, tb_codcena)
);

CREATE TABLE movanal (
    codditt TEXT DEFAULT ' ',
    mn_tipork TEXT DEFAULT ' ',
    mn_anno INTEGER DEFAULT 0,
    mn_serie TEXT DEFAULT ' ',
    mn_numdoc INTEGER DEFAULT 0
);

-- Counterparts (contropartite) with their general account, and the analytic accounts (a general
-- account that requires the competence period: an_flrifboi / ac_flrifboi "S").
CREATE TABLE tabcove (
    tb_codcove INTEGER PRIMARY KEY,
    tb_concove INTEGER DEFAULT 0,
    tb_concovag INTEGER DEFAULT 0
);

CREATE TABLE anagca (
    codditt TEXT DEFAULT ' ',
    ac_conto INTEGER DEFAULT 0,
    ac_flrifboi TEXT DEFAULT 'N',
    PRIMARY KEY (codditt, ac_conto)
);

-- Declarations of intent of customers ("C") and suppliers ("F").
CREATE TABLE dichint (
    codditt TEXT DEFAULT ' ',
    di_tipo TEXT DEFAULT ' ',
    di_anno INTEGER DEFAULT 0,
    di_numero INTEGER DEFAULT 0,
    di_conto INTEGER DEFAULT 0,
    di_impmaxplaf DECIMAL DEFAULT 0,
    di_datini DATETIME,
    di_datfin DATETIME,
    di_annull TEXT DEFAULT 'N',
    PRIMARY KEY (codditt, di_tipo, di_anno, di_numero)
);

-- Gift card and fidelity-point movements of retail documents.
CREATE TABLE movgift (
    codditt TEXT DEFAULT ' ',
    mg_tipork TEXT DEFAULT ' ',
    mg_anno INTEGER DEFAULT 0,
    mg_serie TEXT DEFAULT ' ',
    mg_numdoc INTEGER DEFAULT 0
);

CREATE TABLE movpunti (
    codditt TEXT DEFAULT ' ',
    mp_tipork TEXT DEFAULT ' ',
    mp_anno INTEGER DEFAULT 0,
    mp_serie TEXT DEFAULT ' ',
    mp_numdoc INTEGER DEFAULT 0
);

-- Labels of the load units (UdC) printed for the goods receipt of a document.
CREATE TABLE etiudc (
    codditt TEXT DEFAULT ' ',
    eu_tipork TEXT DEFAULT ' ',
    eu_anno INTEGER DEFAULT 0,
    eu_serie TEXT DEFAULT ' ',
    eu_numdoc INTEGER DEFAULT 0,
    eu_codudc TEXT DEFAULT ' '
);

-- edit: the header's and the rows' changes (issue 5)
-- Price lists: the price of an article in a list, valid from lc_datini, for quantities from lc_daquant.
CREATE TABLE listini (
    codditt TEXT DEFAULT ' ',
    lc_codart TEXT DEFAULT ' ',
    lc_listino INTEGER DEFAULT 0,
    lc_datini DATETIME,
    lc_daquant DECIMAL DEFAULT 0,
    lc_prezzo DECIMAL DEFAULT 0,
    PRIMARY KEY (codditt, lc_codart, lc_listino, lc_datini, lc_daquant)
);

-- Row discounts of a customer (or of its discount class) for an article (or its discount class);
-- 0 / ' ' stand for any.
CREATE TABLE sconti (
    codditt TEXT DEFAULT ' ',
    so_conto INTEGER DEFAULT 0,
    so_clscan INTEGER DEFAULT 0,
    so_codart TEXT DEFAULT ' ',
    so_clascon INTEGER DEFAULT 0,
    so_scont1 DECIMAL DEFAULT 0,
    so_scont2 DECIMAL DEFAULT 0,
    so_scont3 DECIMAL DEFAULT 0,
    so_scont4 DECIMAL DEFAULT 0,
    so_scont5 DECIMAL DEFAULT 0,
    so_scont6 DECIMAL DEFAULT 0,
    PRIMARY KEY (codditt, so_conto, so_clscan, so_codart, so_clascon)
);

-- Structure of an article: its components (ak_codfigli, ak_quant per unit).
CREATE TABLE artkit (
    codditt TEXT DEFAULT ' ',
    ak_codart TEXT DEFAULT ' ',
    ak_riga INTEGER DEFAULT 0,
    ak_codfigli TEXT DEFAULT ' ',
    ak_quant DECIMAL DEFAULT 0,
    ak_composiz TEXT DEFAULT ' ',
    PRIMARY KEY (codditt, ak_codart, ak_riga)
);

-- CONAI exemption of a customer for the articles of a subgroup.
CREATE TABLE anacona (
    codditt TEXT DEFAULT ' ',
    acn_conto INTEGER DEFAULT 0,
    acn_sotgru INTEGER DEFAULT 0,
    acn_perescon DECIMAL DEFAULT 0,
    PRIMARY KEY (codditt, acn_conto, acn_sotgru)
);

-- Warehouses: tb_flclavo ' ' own goods, 'C' others' goods held here, another value a subcontractor's.
CREATE TABLE tabmaga (
    tb_codmaga INTEGER PRIMARY KEY,
    tb_desmaga TEXT DEFAULT ' ',
    tb_flclavo TEXT DEFAULT ' ',
    tb_codstab INTEGER DEFAULT 0,
    tb_magconto INTEGER DEFAULT 0 -- the account (customer/supplier) of the warehouse
);

-- Countries, with their ISO code.
CREATE TABLE tabstat (
    tb_codstat TEXT PRIMARY KEY,
    tb_desstat TEXT DEFAULT ' ',
    tb_siglaiso TEXT DEFAULT ' '
);

-- Intrastat codes of the header (et_codntra, et_codport, et_codrsta, et_coderog, et_codmodi) and
-- of the rows (ec_codnomc, combined nomenclature).
CREATE TABLE tabntra (
    tb_codntra INTEGER PRIMARY KEY,
    tb_desntra TEXT DEFAULT ' '
);
CREATE TABLE tabmpor (
    tb_codmpor TEXT PRIMARY KEY,
    tb_desmpor TEXT DEFAULT ' '
);
CREATE TABLE tabrsta (
    tb_codrsta INTEGER PRIMARY KEY,
    tb_desrsta TEXT DEFAULT ' '
);
CREATE TABLE taberog (
    tb_coderog TEXT PRIMARY KEY,
    tb_deserog TEXT DEFAULT ' '
);
CREATE TABLE tabmodi (
    tb_codmodi TEXT PRIMARY KEY,
    tb_desmodi TEXT DEFAULT ' '
);
CREATE TABLE tabtaric (
    tb_codtaric TEXT PRIMARY KEY,
    tb_destaric TEXT DEFAULT ' '
);

-- zoom (issue 11): look-ups
-- Job orders, with their description.
CREATE TABLE commess (
    codditt TEXT DEFAULT ' ',
    co_comme INTEGER DEFAULT 0,
    co_descr1 TEXT DEFAULT ' ',
    PRIMARY KEY (codditt, co_comme)
);

-- Inspection sheets (collaudi) made for the rows of a document.
CREATE TABLE collaudi (
    codditt TEXT DEFAULT ' ',
    co_tipork TEXT DEFAULT ' ',
    co_anno INTEGER DEFAULT 0,
    co_serie TEXT DEFAULT ' ',
    co_numdoc INTEGER DEFAULT 0,
    co_riga INTEGER DEFAULT 0,
    PRIMARY KEY (codditt, co_tipork, co_anno, co_serie, co_numdoc, co_riga)
);

-- Payment codes by amount bands: a document with payment ps_codpaga whose amount reaches
-- ps_impda takes ps_codpagasc (the band with the highest ps_impda not above the amount).
-- ps_tipork ' ', ps_codtpbf 0, ps_conto 0: any; ps_deterior 'S': bands of the documents of
-- perishable goods (art. 62).
CREATE TABLE pagscag (
    codditt TEXT DEFAULT ' ',
    ps_codpaga INTEGER DEFAULT 0,
    ps_tipork TEXT DEFAULT ' ',
    ps_codtpbf INTEGER DEFAULT 0,
    ps_conto INTEGER DEFAULT 0,
    ps_deterior TEXT DEFAULT 'N',
    ps_impda DECIMAL DEFAULT 0,
    ps_codpagasc INTEGER DEFAULT 0
);

-- operazioni (issue 9): document-wide operations
-- Price lists: tb_ivato 'S' when the list's prices include VAT.
CREATE TABLE tablist (
    tb_codlist INTEGER PRIMARY KEY,
    tb_ivato TEXT DEFAULT 'N'
);

-- document attachments (DuplicaDocAllole, DeleteDocAllole)
CREATE TABLE allole (
    codditt TEXT DEFAULT ' ',
    ao_ordini TEXT DEFAULT 'N',
    ao_tipork TEXT DEFAULT ' ',
    ao_anno INTEGER DEFAULT 0,
    ao_serie TEXT DEFAULT ' ',
    ao_numdoc INTEGER DEFAULT 0,
    ao_livello INTEGER DEFAULT 1,
    ao_progr INTEGER DEFAULT 0,
    ao_descr TEXT DEFAULT ' ',
    ao_percorso TEXT DEFAULT ' '
);

-- accconf (access configuration): the blocks set for operator ac_opnome on the documents of
-- type ac_tipork. ac_tipo: 'CA' warehouse causale ac_codice, 'CS' production-unload causale
-- ac_codice, 'CANC' deleting, 'VIS' opening.
CREATE TABLE accconf (
    codditt TEXT DEFAULT ' ',
    ac_tipork TEXT DEFAULT ' ',
    ac_opnome TEXT DEFAULT ' ',
    ac_tipo TEXT DEFAULT ' ',
    ac_codice INTEGER DEFAULT 0
);
