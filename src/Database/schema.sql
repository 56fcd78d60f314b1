-- The database of the textbook module: one PostgreSQL schema per data layer (dalident, dalsase,
-- dalensinobasico, profissional), tables and columns named as the data layer's Columns say
-- (unquoted, so they fold to lower case), and the reference rows the code relies on.
-- Running it again drops and recreates everything.
DROP SCHEMA IF EXISTS dalident CASCADE;
DROP SCHEMA IF EXISTS dalsase CASCADE;
DROP SCHEMA IF EXISTS dalensinobasico CASCADE;
DROP SCHEMA IF EXISTS profissional CASCADE;
CREATE SCHEMA dalident;
CREATE SCHEMA dalsase;
CREATE SCHEMA dalensinobasico;
CREATE SCHEMA profissional;

CREATE TABLE dalident.IdentAluno (
    Pk_IdentAluno serial PRIMARY KEY,
    Nome varchar(200),
    NumeroProcesso integer
);

-- Grades: the key is the grade + 4 (14, 15 and 16 are the 10th, 11th and 12th grades).
CREATE TABLE dalident.NomeAnoEscolar (
    Pk_NomeAnoEscolar integer PRIMARY KEY,
    Designacao varchar(50) NOT NULL
);
INSERT INTO dalident.NomeAnoEscolar (Pk_NomeAnoEscolar, Designacao)
SELECT g + 4, g || 'º Ano' FROM generate_series(1, 12) AS g;

CREATE TABLE dalident.EscolaAgrupamento (
    Pk_EscolaAgrupamento serial PRIMARY KEY,
    Nome varchar(200) NOT NULL,
    Ativa boolean NOT NULL DEFAULT true
);

-- The textbook catalogue.
CREATE TABLE dalident.ManualEscolar (
    Pk_ManualEscolar serial PRIMARY KEY,
    Titulo varchar(300),
    Editora varchar(200),
    Isbn varchar(50),
    Autores varchar(300),
    Codigo varchar(50),
    PrecoReferencia numeric(10,2),
    Disciplina varchar(200),
    Fk_AnoEscolarRefer integer,
    EstaDisponivel boolean,
    AlteradoPor varchar(200)
);

-- A catalogue textbook offered by a school for a grade in a school year.
CREATE TABLE dalident.ManualEscolarAnoLetivo (
    Pk_ManualEscolarAnoLetivo serial PRIMARY KEY,
    Fk_ManualEscolar integer NOT NULL,
    Fk_EscolaAgrupamento integer,
    AnoLectivo integer,
    Fk_AnoEscolar integer,
    Profissional boolean,
    Recorrente boolean,
    UnidadesIniciais integer,
    Preco numeric(10,2),
    Ativo boolean,
    AlteradoPor varchar(200)
);

CREATE TABLE dalsase.Candidatura (
    Pk_Candidatura serial PRIMARY KEY,
    Fk_Aluno integer,
    Fk_Turma integer,
    NomeTurma varchar(50),
    Fk_Ano integer,
    AnoLectivo integer,
    Fk_Escola integer,
    Fk_Escalao integer,
    Fk_Matricula integer,
    MatriculaInovarAlunos boolean,
    MatriculaInovarProfissional boolean,
    Repetente boolean,
    SemLivros boolean,
    EmprestimoLivros boolean,
    AlteradoPor varchar(200)
);

-- A pupil's textbook (loan), through the pupil's application.
CREATE TABLE dalsase.ManualEscolarAluno (
    Pk_ManualEscolarAluno serial PRIMARY KEY,
    Fk_Candidatura integer,
    Fk_ManualEscolarAnoLetivo integer,
    NRegisto integer,
    Data date,
    Devolucao date,
    Turma varchar(50),
    Fk_Estado integer,
    Valor numeric(10,2),
    Subsidio boolean,
    Bolsa boolean,
    AlteradoPor varchar(200)
);

CREATE TABLE dalsase.RegistoManualEntradaSaida (
    Pk_RegistoManualEntradaSaida serial PRIMARY KEY,
    Fk_ManualEscolarAnoLetivo integer NOT NULL,
    DataMovimento date NOT NULL,
    TipoMovimento varchar(20) NOT NULL,
    Quantidade integer NOT NULL
);

CREATE TABLE dalsase.DistribuicaoManuaisPorEscalo (
    Pk_DistribuicaoManuaisPorEscaloes serial PRIMARY KEY,
    Fk_Manual integer,
    AnoLectivo integer,
    EscalaoA boolean,
    EscalaoB boolean,
    EscalaoPOPHA boolean,
    EscalaoPOPHB boolean
);

CREATE TABLE dalsase.EstadoManual (
    Pk_EstadoManual serial PRIMARY KEY,
    Descricao varchar(100),
    Activo boolean
);

CREATE TABLE dalsase.LogManuaisEscolares (
    Pk_LogManuaisEscolares serial PRIMARY KEY,
    DataRegisto timestamp NOT NULL,
    Programa integer,
    Titulo varchar(300),
    Cabecalho varchar(300),
    Detalhes text,
    TargetId integer,
    NomeFicheiro varchar(300),
    Ficheiro bytea,
    AnoEconomico integer,
    AnoLetivo integer,
    Ip varchar(100),
    Utilizador varchar(200)
);

CREATE TABLE dalensinobasico.Turma (
    Pk_Turma serial PRIMARY KEY,
    Fk_Escola integer
);

CREATE TABLE profissional.Turma (
    Pk_Turma serial PRIMARY KEY,
    Fk_EscolaAgrupamento integer
);
