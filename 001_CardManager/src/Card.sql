-- Card.mdb: the tables and saved queries that CardManager reads and writes, with its master rows.
-- Kept as SQLite (see stubs/OleDb). Declared types give the program's DataTable types:
-- INT Int32, SMALLINT Int16, REAL Single, BIT Boolean; the AutoNumber ids are INTEGER PRIMARY KEY.
-- Text(n) columns are held to their size as in Jet.

CREATE TABLE AttributeMaster (Id INT PRIMARY KEY, Name VARCHAR(8) NOT NULL);
CREATE TABLE MaterialMaster (Id INT PRIMARY KEY, Name VARCHAR(32) NOT NULL);
CREATE TABLE GradeMaster (Id INT PRIMARY KEY, Name VARCHAR(4) NOT NULL);
CREATE TABLE CategoryMaster (Id INT PRIMARY KEY, Name VARCHAR(8) NOT NULL);
-- The grades that each material comes in.
CREATE TABLE MaterialFilter (MaterialId INT NOT NULL, GradeId INT NOT NULL, PRIMARY KEY (MaterialId, GradeId));

CREATE TABLE CardTable (
  Id INTEGER PRIMARY KEY,
  Name VARCHAR(32) NOT NULL CHECK (length(Name) <= 32),
  Phonetic VARCHAR(64) CHECK (length(Phonetic) <= 64),
  AttributeId INT NOT NULL,
  Category VARCHAR(8) CHECK (length(Category) <= 8),
  Estimation REAL,
  CurrentGrade SMALLINT NOT NULL DEFAULT 0,
  FinalGrade SMALLINT NOT NULL DEFAULT 0,
  TargetGrade SMALLINT NOT NULL DEFAULT 0,
  Cost SMALLINT, Level SMALLINT, HP SMALLINT, ATK SMALLINT,
  Remarks VARCHAR(120) CHECK (length(Remarks) <= 120),
  Hidden BIT NOT NULL DEFAULT 0,
  Skill1 BIT NOT NULL DEFAULT 0, Skill2 BIT NOT NULL DEFAULT 0, Skill3 BIT NOT NULL DEFAULT 0,
  Skill4 BIT NOT NULL DEFAULT 0, Skill5 BIT NOT NULL DEFAULT 0, Skill6 BIT NOT NULL DEFAULT 0,
  Skill7 BIT NOT NULL DEFAULT 0, Skill8 BIT NOT NULL DEFAULT 0, Skill9 BIT NOT NULL DEFAULT 0,
  Skill10 BIT NOT NULL DEFAULT 0, Skill11 BIT NOT NULL DEFAULT 0, Skill12 BIT NOT NULL DEFAULT 0,
  Skill13 BIT NOT NULL DEFAULT 0, Skill14 BIT NOT NULL DEFAULT 0, Skill15 BIT NOT NULL DEFAULT 0,
  Skill16 BIT NOT NULL DEFAULT 0);
-- The grade steps of a card: CardTable's CurrentGrade, TargetGrade and FinalGrade are Index values.
-- Index is INT: the editor selects its grade combos (GradeIndexList) with Integer values, and Mono's
-- ComboBox.SelectedValue matches an item only when the types are equal.
CREATE TABLE GradeIndexTable (CardId INT NOT NULL, [Index] INT NOT NULL, GradeId INT NOT NULL,
  PRIMARY KEY (CardId, [Index]));
-- The materials that a card needs to evolve from the step Index to the next.
CREATE TABLE MaterialTable (CardId INT NOT NULL, [Index] SMALLINT NOT NULL, MaterialId INT NOT NULL,
  GradeId INT NOT NULL, Count SMALLINT NOT NULL DEFAULT 1, PRIMARY KEY (CardId, [Index], MaterialId, GradeId));
CREATE TABLE StockTable (AttributeId INT NOT NULL, MaterialId INT NOT NULL, GradeId INT NOT NULL,
  PresentBox SMALLINT NOT NULL DEFAULT 0, CardBox SMALLINT NOT NULL DEFAULT 0, Used SMALLINT NOT NULL DEFAULT 0,
  PRIMARY KEY (AttributeId, MaterialId, GradeId));
CREATE TABLE PresentBox (
  Id INTEGER PRIMARY KEY,
  Name VARCHAR(32) NOT NULL DEFAULT '' CHECK (length(Name) <= 32),
  Grade VARCHAR(4) CHECK (length(Grade) <= 4),
  AttributeId INT,
  Deleted BIT NOT NULL DEFAULT 0);

-- Saved queries.
CREATE VIEW CardList AS
SELECT A.Name AS Attribute, C.Name, C.Phonetic, C.Category, C.Cost, C.Level, C.HP, C.ATK, C.Estimation,
  G1.Name AS Grade, G2.Name AS Final, G3.Name AS Target,
  C.Id, C.AttributeId, C.CurrentGrade, C.FinalGrade, C.TargetGrade, C.Remarks, C.Hidden,
  C.Skill1, C.Skill2, C.Skill3, C.Skill4, C.Skill5, C.Skill6, C.Skill7, C.Skill8,
  C.Skill9, C.Skill10, C.Skill11, C.Skill12, C.Skill13, C.Skill14, C.Skill15, C.Skill16
FROM CardTable AS C
  LEFT JOIN AttributeMaster AS A ON A.Id = C.AttributeId
  LEFT JOIN GradeIndexTable AS I1 ON I1.CardId = C.Id AND I1.[Index] = C.CurrentGrade
  LEFT JOIN GradeMaster AS G1 ON G1.Id = I1.GradeId
  LEFT JOIN GradeIndexTable AS I2 ON I2.CardId = C.Id AND I2.[Index] = C.FinalGrade
  LEFT JOIN GradeMaster AS G2 ON G2.Id = I2.GradeId
  LEFT JOIN GradeIndexTable AS I3 ON I3.CardId = C.Id AND I3.[Index] = C.TargetGrade
  LEFT JOIN GradeMaster AS G3 ON G3.Id = I3.GradeId
ORDER BY C.AttributeId, C.Phonetic;

-- The stock of each material against what the cards of that attribute need up to their target
-- grade (MaterialList) or their final grade (FullMaterialList).
CREATE VIEW MaterialList AS
SELECT G.Name AS Grade,
  IFNULL((SELECT SUM(M.Count) FROM MaterialTable AS M INNER JOIN CardTable AS C ON C.Id = M.CardId
    WHERE C.AttributeId = S.AttributeId AND M.MaterialId = S.MaterialId AND M.GradeId = S.GradeId
      AND M.[Index] >= C.CurrentGrade AND M.[Index] < C.TargetGrade), 0) AS Needs,
  S.PresentBox, S.CardBox, S.Used, S.AttributeId, S.MaterialId, S.GradeId
FROM StockTable AS S INNER JOIN GradeMaster AS G ON G.Id = S.GradeId
ORDER BY S.AttributeId, S.MaterialId, S.GradeId;

CREATE VIEW FullMaterialList AS
SELECT G.Name AS Grade,
  IFNULL((SELECT SUM(M.Count) FROM MaterialTable AS M INNER JOIN CardTable AS C ON C.Id = M.CardId
    WHERE C.AttributeId = S.AttributeId AND M.MaterialId = S.MaterialId AND M.GradeId = S.GradeId
      AND M.[Index] >= C.CurrentGrade AND M.[Index] < C.FinalGrade), 0) AS Needs,
  S.PresentBox, S.CardBox, S.Used, S.AttributeId, S.MaterialId, S.GradeId
FROM StockTable AS S INNER JOIN GradeMaster AS G ON G.Id = S.GradeId
ORDER BY S.AttributeId, S.MaterialId, S.GradeId;

-- Number is the place of a present in the box, ten to a page.
CREATE VIEW PresentList AS
SELECT (SELECT COUNT(*) FROM PresentBox AS B WHERE B.Id < P.Id) / 10 + 1 AS Page,
  P.Name, P.Grade, P.AttributeId, P.Id, P.Deleted,
  (SELECT COUNT(*) FROM PresentBox AS B WHERE B.Id <= P.Id) AS Number
FROM PresentBox AS P
ORDER BY P.Id;

CREATE VIEW GradeIndexList AS
SELECT I.CardId, I.[Index], G.Name
FROM GradeIndexTable AS I INNER JOIN GradeMaster AS G ON G.Id = I.GradeId
ORDER BY I.CardId, I.[Index];

-- Master rows.
INSERT INTO AttributeMaster VALUES (1, '火'), (2, '水'), (3, '雷');
INSERT INTO MaterialMaster VALUES (1, 'クリスタル'), (2, 'エッセンス'), (3, 'オーブ');
INSERT INTO GradeMaster VALUES (1, 'C'), (2, 'B'), (3, 'A'), (4, 'S'), (5, 'SS');
INSERT INTO CategoryMaster VALUES (1, 'ドラゴン'), (2, '戦士'), (3, '術士');
INSERT INTO MaterialFilter VALUES (1, 1), (1, 2), (1, 3), (2, 2), (2, 3), (2, 4), (3, 3), (3, 4), (3, 5);
-- One stock row for each attribute and material grade.
INSERT INTO StockTable (AttributeId, MaterialId, GradeId)
SELECT A.Id, F.MaterialId, F.GradeId FROM AttributeMaster AS A, MaterialFilter AS F;

-- Example cards and presents.
INSERT INTO CardTable (Id, Name, Phonetic, AttributeId, Category, Estimation, CurrentGrade, FinalGrade, TargetGrade,
  Cost, Level, HP, ATK, Remarks, Hidden, Skill3) VALUES
  (1, '炎の竜', 'ほのおのりゅう', 1, 'ドラゴン', 4.5, 0, 2, 2, 20, 60, 2500, 3000, '全体攻撃', 0, 1),
  (2, '赤い剣士', 'あかいけんし', 1, '戦士', 3.5, 1, 2, 1, 12, 40, 1800, 1500, NULL, 0, 0),
  (3, '灰の術士', 'はいのじゅつし', 1, '術士', 2, 0, 1, 0, 8, 30, 1200, 900, NULL, 1, 0),
  (4, '水の精', 'みずのせい', 2, NULL, 5, 0, 1, 1, 15, 50, 2000, 1800, NULL, 0, 1);
INSERT INTO GradeIndexTable VALUES (1, 0, 1), (1, 1, 2), (1, 2, 3), (2, 0, 2), (2, 1, 3), (2, 2, 4),
  (3, 0, 1), (3, 1, 2), (4, 0, 3), (4, 1, 4);
INSERT INTO MaterialTable VALUES (1, 0, 1, 1, 2), (1, 0, 2, 2, 1), (1, 1, 1, 2, 3), (2, 1, 2, 3, 2),
  (3, 0, 1, 1, 1), (4, 0, 3, 3, 2);
INSERT INTO PresentBox (Name, Grade, AttributeId, Deleted) VALUES
  ('クリスタル', 'C', 1, 0), ('エッセンス', 'B', 2, 0), ('オーブ', 'A', NULL, 0), ('クリスタル', 'B', 1, 1);
