-- Example rows for ./run.sh example: two schools, three textbooks offered in 2025/26, stock
-- registers and one pupil's loan.
INSERT INTO dalident.EscolaAgrupamento (Pk_EscolaAgrupamento, Nome) VALUES (1, 'Escola Básica da Sé'), (2, 'Escola Secundária do Rio');
INSERT INTO dalident.IdentAluno (Pk_IdentAluno, Nome, NumeroProcesso) VALUES (1, 'Ana Sousa', 1001);
INSERT INTO dalident.ManualEscolar (Pk_ManualEscolar, Titulo, Editora, Isbn, Autores, Codigo, PrecoReferencia, Disciplina, Fk_AnoEscolarRefer, EstaDisponivel) VALUES
  (1, 'Alfa 5', 'Porto Editora', '9789720000011', 'A. Costa', 'A5', 12.50, 'Matemática', 9, true),
  (2, 'Palavras 5', 'Texto', '9789720000028', 'B. Reis', 'P5', 10.90, 'Português', 9, true),
  (3, 'Física 10', 'Areal', '9789720000035', 'C. Lima', 'F10', 21.00, 'Física e Química A', 14, true);
INSERT INTO dalident.ManualEscolarAnoLetivo (Pk_ManualEscolarAnoLetivo, Fk_ManualEscolar, Fk_EscolaAgrupamento, AnoLectivo, Fk_AnoEscolar, Profissional, Recorrente, UnidadesIniciais, Preco, Ativo) VALUES
  (1, 1, 1, 2025, 9, false, false, 0, 12.50, true),
  (2, 1, 2, 2025, 9, false, false, 0, 12.50, true),
  (3, 2, 1, 2025, 9, false, false, 0, 10.90, true),
  (4, 3, 2, 2025, 14, false, false, 0, 21.00, true);
SELECT setval('dalident.escolaagrupamento_pk_escolaagrupamento_seq', 2), setval('dalident.identaluno_pk_identaluno_seq', 1),
       setval('dalident.manualescolar_pk_manualescolar_seq', 3), setval('dalident.manualescolaranoletivo_pk_manualescolaranoletivo_seq', 4);
INSERT INTO dalsase.RegistoManualEntradaSaida (Fk_ManualEscolarAnoLetivo, DataMovimento, TipoMovimento, Quantidade) VALUES
  (1, '2025-09-01', 'Entrada', 20), (2, '2025-09-01', 'Entrada', 15), (2, '2025-09-20', 'Saida', 3), (3, '2025-09-02', 'Entrada', 25), (4, '2025-09-03', 'Entrada', 8);
INSERT INTO dalsase.Candidatura (Pk_Candidatura, Fk_Aluno, Fk_Ano, AnoLectivo) VALUES (1, 1, 9, 2025);
INSERT INTO dalsase.ManualEscolarAluno (Fk_Candidatura, Fk_ManualEscolarAnoLetivo, NRegisto, Data, Devolucao) VALUES (1, 1, 1, '2025-09-15', NULL);
