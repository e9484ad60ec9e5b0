-- Rows the example (example/Program.vb) expects, for company DEMO. Run it again at will.
-- VAT codes 22 (22%) and 10 (10%): the VAT codes of the example's two lines.
INSERT INTO tabciva (tb_codciva, tb_desciva, tb_aliq) VALUES
  (22, 'Aliquota ordinaria 22%', 22),
  (10, 'Aliquota ridotta 10%', 10)
ON CONFLICT (tb_codciva) DO UPDATE SET tb_desciva = EXCLUDED.tb_desciva, tb_aliq = EXCLUDED.tb_aliq;
-- Payment code 1 of company DEMO: cash (tb_tippaga 4), so the issued document counts as paid.
INSERT INTO tabpaga (codditt, tb_codpaga, tb_despaga, tb_tippaga) VALUES
  ('DEMO', 1, 'Contanti', 4)
ON CONFLICT (codditt, tb_codpaga) DO UPDATE SET tb_despaga = EXCLUDED.tb_despaga, tb_tippaga = EXCLUDED.tb_tippaga;
-- Stamp-duty table of company DEMO (row 1, no thresholds): the totals always read it.
INSERT INTO tabbotr (codditt, tb_codbotr, tb_desbotr) VALUES ('DEMO', 1, 'Bolli')
ON CONFLICT (codditt, tb_codbotr) DO NOTHING;
