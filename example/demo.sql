-- The few rows the example's run needs: one company DEMO with a store, a department, this
-- machine as workstation (@p0 is the machine's name), VAT codes, payments, a warehouse, the
-- sales settings, the numbering and the retail personalisations.
INSERT INTO TABSTAB (codditt, tb_codstab, tb_desstab, tb_cliepriv) VALUES ('DEMO', 1, 'Negozio centro', 1000);
INSERT INTO TABRERE (codditt, tb_codrere, tb_desrere, tb_codstab) VALUES ('DEMO', 1, 'Reparto casse', 1);
INSERT INTO TABREPC (codditt, tb_codrepc, tb_desrepc, tb_codrere) VALUES ('DEMO', @p0, 'Cassa 1', 1);
INSERT INTO TABMAGA (codditt, tb_codmaga, tb_desmaga, tb_codstab) VALUES ('DEMO', 1, 'Magazzino negozio', 1);
INSERT INTO TABPEVE (codditt, tb_codpeve, tb_vtipobf, tb_vmagazz, tb_vscorpo) VALUES ('DEMO', 1, 1, 1, 'S');
INSERT INTO TABPEAC (codditt, tb_codpeac) VALUES ('DEMO', 1);
INSERT INTO TABCIVA (codditt, tb_codciva, tb_desciva, tb_aliq) VALUES ('DEMO', 22, 'IVA 22%', 22);
INSERT INTO TABCIVA (codditt, tb_codciva, tb_desciva, tb_aliq) VALUES ('DEMO', 10, 'IVA 10%', 10);
INSERT INTO TABPAGA (codditt, tb_codpaga, tb_despaga, tb_tippaga, tb_tipincecr) VALUES ('DEMO', 1, 'Contanti', 1, 'C');
INSERT INTO TABPAGA (codditt, tb_codpaga, tb_despaga, tb_tippaga, tb_tipincecr) VALUES ('DEMO', 2, 'Carta di credito', 1, 'V');
INSERT INTO ANAGRA (codditt, an_conto, an_tipo, an_descr1) VALUES ('DEMO', 1000, 'C', 'Cliente generico');
INSERT INTO PERSONAL (codditt, pe_nome, val) VALUES ('DEMO', 'RetailClieGenerico', '0');
INSERT INTO PERSONAL (codditt, pe_nome, val) VALUES ('DEMO', 'RetailDefTipoRk', 'C');
INSERT INTO PERSONAL (codditt, pe_nome, val) VALUES ('DEMO', 'RetailDefTipobf', '0');
INSERT INTO PERSONAL (codditt, pe_nome, val) VALUES ('DEMO', 'RetailDefPaga2', '0');
INSERT INTO PERSONAL (codditt, pe_nome, val) VALUES ('DEMO', 'RetailDefCommeca', '0');
INSERT INTO PERSONAL (codditt, pe_nome, val) VALUES ('DEMO', 'RetailDefSubCommeca', ' ');
INSERT INTO NUMERAZ (codditt, nu_tipo, nu_serie, nu_anno, nu_numero) VALUES ('DEMO', 'RE', ' ', 0, 0);
-- ==== Lines and pricing ====
-- Two articles with a barcode (the coffee also sold by the pack of 6), the public price list
-- (VAT included) with their prices, and the customer's price list.
INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES ('DEMO', 'PENNA', 'Penna a sfera blu', 'PZ', 22);
INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_confez2, ar_qtacon2, ar_codiva) VALUES ('DEMO', 'CAFFE', 'Caffe macinato 250 g', 'PZ', 'CF', 6, 10);
INSERT INTO BARCODE (codditt, bc_code, bc_codart, bc_unmis) VALUES ('DEMO', '8001234567895', 'PENNA', 'PZ');
INSERT INTO BARCODE (codditt, bc_code, bc_codart, bc_unmis) VALUES ('DEMO', '8009876543217', 'CAFFE', 'PZ');
INSERT INTO TABLIST (codditt, tb_codlist, tb_deslist, tb_ivato) VALUES ('DEMO', 1, 'Listino al pubblico', 'S');
INSERT INTO LISTINI (codditt, lc_codart, lc_listino, lc_prezzo) VALUES ('DEMO', 'PENNA', 1, 1.22);
INSERT INTO LISTINI (codditt, lc_codart, lc_listino, lc_prezzo) VALUES ('DEMO', 'CAFFE', 1, 3.30);
UPDATE ANAGRA SET an_listino = 1 WHERE codditt = 'DEMO' AND an_conto = 1000;
-- ==== Header, totals and the ticket ====
-- A bill type for the counter, the descriptive article of the subtotal lines, the defaults for
-- company customers, a customer with agent, carrier, delivery terms and a payment in two
-- instalments.
INSERT INTO TABTPBF (codditt, tb_codtpbf, tb_destpbf) VALUES ('DEMO', 1, 'Vendita al banco');
UPDATE PERSONAL SET val = '1' WHERE pe_nome = 'RetailDefTipobf';
INSERT INTO ARTICO (codditt, ar_codart, ar_descr) VALUES ('DEMO', 'D', 'Riga descrittiva');
INSERT INTO PERSONAL (codditt, pe_nome, val) VALUES ('DEMO', 'RetailDefPaga', '0');
INSERT INTO PERSONAL (codditt, pe_nome, val) VALUES ('DEMO', 'RetailDefTipoRkAzi', 'C');
INSERT INTO PERSONAL (codditt, pe_nome, val) VALUES ('DEMO', 'RetailDefPaga2Azi', '0');
INSERT INTO PERSONAL (codditt, pe_nome, val) VALUES ('DEMO', 'RetailDefPagaAziende', '0');
INSERT INTO TABPAGA (codditt, tb_codpaga, tb_despaga, tb_tippaga, tb_tipincecr, tb_numrate, tb_ggprima, tb_ggrate) VALUES ('DEMO', 3, 'Ricevuta bancaria 30-60 gg', 3, 'R', 2, 30, 30);
INSERT INTO TABCAGE (codditt, tb_codcage, tb_descage) VALUES ('DEMO', 5, 'Mario Bianchi');
INSERT INTO TABVETT (codditt, tb_codvett, tb_desvett) VALUES ('DEMO', 1, 'Corriere espresso');
INSERT INTO TABPORT (codditt, tb_codport, tb_desport) VALUES ('DEMO', 'F', 'Franco');
INSERT INTO ANAGRA (codditt, an_conto, an_tipo, an_descr1, an_citta, an_codpag, an_agente, an_vett, an_porto, an_listino) VALUES ('DEMO', 2001, 'C', 'Rossi SpA', 'Milano', 3, 5, 1, 'F', 1);
-- ==== Documents ====
-- ==== Cash register and POS terminal ====
-- The workstation's register: its program reads SR_DATI.TXT in the folder ./cassa (next to where the
-- example runs) when SR_START.TXT appears. A bill type with VAT-inclusive prices, as a fiscal receipt needs.
INSERT INTO TABREEC (codditt, tb_codreec, tb_desreec, tb_dirfile, tb_sagenfile, tb_sanomefile, tb_safilesema, tb_samaxdesart, tb_saesresto, tb_saestppag, tb_cfgstr2, tb_cfgstr3, tb_cfgnum1) VALUES ('DEMO', 1, 'Registratore di cassa', './cassa', 'S', 'SR_DATI.TXT', 'SR_START.TXT', 24, 'S', 'S', 'R', 'START', 20);
UPDATE TABREPC SET tb_codreec = 1 WHERE codditt = 'DEMO';
UPDATE TABCIVA SET tb_reparto = 1 WHERE codditt = 'DEMO' AND tb_codciva = 22;
UPDATE TABCIVA SET tb_reparto = 2 WHERE codditt = 'DEMO' AND tb_codciva = 10;
INSERT INTO TABTPBF (codditt, tb_codtpbf, tb_destpbf, tb_tscorpo) VALUES ('DEMO', 2, 'Vendita al banco IVA inclusa', 'S');
