-- Input records for the README example: company 1, customer 1001, articles ART1 and ART2 with
-- their list prices, VAT code 22, payment code 1, warehouse 1, document kind 1, causale 1,
-- sales offset account (contropartita) 1.
INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1, an_indir, an_cap, an_citta, an_prov, an_codpag, an_listino)
    VALUES ('1', 1001, 'C', 'Rossi Srl', 'Via Roma 1', '20100', 'Milano', 'MI', 1, 1);
INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES ('1', 'ART1', 'Vite', 'PZ', 22), ('1', 'ART2', 'Dado', 'PZ', 22);
INSERT INTO listini (codditt, lc_codart, lc_listino, lc_datini, lc_daquant, lc_prezzo)
    VALUES ('1', 'ART1', 1, '2000-01-01 00:00:00', 0, 2.5), ('1', 'ART2', 1, '2000-01-01 00:00:00', 0, 1.2);
INSERT INTO tabciva (tb_codciva, tb_desciva, tb_aliq) VALUES (22, 'IVA 22%', 22);
INSERT INTO tabpaga (tb_codpaga, tb_despaga, tb_tippaga) VALUES (1, 'Rimessa diretta', 3);
INSERT INTO tabmaga (tb_codmaga, tb_desmaga) VALUES (1, 'Sede');
INSERT INTO tabtpbf (tb_codtpbf, tb_destpbf) VALUES (1, 'DDT');
INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_tipcaum, tb_esist) VALUES (1, 'Vendita', 'S', -1);
INSERT INTO tabcove (tb_codcove) VALUES (1);
