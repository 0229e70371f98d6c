-- M_90_消費税: consumption tax rates. 消費税改定日 is the day a rate starts (YYYYMMDD), 税No1 the percent.
CREATE TABLE M_90_消費税 (
    消費税改定日 int NOT NULL PRIMARY KEY,
    税No1 int NOT NULL
);
INSERT INTO M_90_消費税 (消費税改定日, 税No1) VALUES (19890401, 3);
INSERT INTO M_90_消費税 (消費税改定日, 税No1) VALUES (19970401, 5);
INSERT INTO M_90_消費税 (消費税改定日, 税No1) VALUES (20140401, 8);
INSERT INTO M_90_消費税 (消費税改定日, 税No1) VALUES (20191001, 10);
