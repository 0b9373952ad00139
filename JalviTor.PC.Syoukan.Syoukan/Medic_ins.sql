-- Medic_ins.mdb (and the upgrade template Medic_ins_NEW.mdb): schema and seed rows for the DAO
-- stand-in over SQLite. Dates are DATETIME text 'yyyy-MM-dd HH:mm:ss'. Master rows are inserted
-- in code order, because the program reads them without ORDER BY.

-- 設定: one row; billing month set, institution fields empty so the menu asks for them.
CREATE TABLE T_設定 (type INTEGER, kencd TEXT, tencd TEXT, no TEXT, eda TEXT, name TEXT,
    insurance INTEGER, hospitalization INTEGER, treatment INTEGER, request DATETIME, path TEXT, Ver DOUBLE);
INSERT INTO T_設定 (type, request, Ver) VALUES (1, '2024-08-01 00:00:00', 4);

-- 受給者 (9 columns; the old layout without PublicPay1/2 has 7).
CREATE TABLE T_基本 (code TEXT, recipient TEXT, name TEXT, birthday DATETIME, n_insurance INTEGER,
    n_insurance_no TEXT, n_ratio INTEGER, PublicPay1 TEXT, PublicPay2 TEXT);

CREATE TABLE T_データ (code TEXT, recipient TEXT, diagnosis DATETIME, eda INTEGER, total INTEGER,
    payment INTEGER, request DATETIME, insurance INTEGER, insurance_no TEXT, hospitalization INTEGER,
    ratio INTEGER, treatment INTEGER, PublicPay1 TEXT, PublicPay2 TEXT);

CREATE TABLE WK_データ (枝番 INTEGER, 氏名 TEXT, 保険者番号 TEXT, 合計点数 INTEGER, 自己負担支払額 INTEGER);

CREATE TABLE T_暗号化 (EncFlg INTEGER);
INSERT INTO T_暗号化 VALUES (9);

CREATE TABLE T_市町村 (code INTEGER, name TEXT);
INSERT INTO T_市町村 VALUES (6, '伊佐市'), (50, '屋久島町'), (51, '南九州市'), (52, '姶良市');

CREATE TABLE T_元号 (code INTEGER, name TEXT);
INSERT INTO T_元号 VALUES (4, '平成'), (5, '令和');

CREATE TABLE T_元号_生年月日 (code INTEGER, name TEXT);
INSERT INTO T_元号_生年月日 VALUES (2, '大正'), (3, '昭和'), (4, '平成'), (5, '令和');

CREATE TABLE T_診療科 (code INTEGER, name TEXT);
INSERT INTO T_診療科 VALUES (10, '内科'), (11, '小児科'), (12, '外科'), (13, '歯科');

CREATE TABLE T_入外区分 (code INTEGER, name TEXT);
INSERT INTO T_入外区分 VALUES (1, '外来'), (3, '入院');

CREATE TABLE T_保険種別 (code INTEGER, name TEXT);
INSERT INTO T_保険種別 VALUES (1, '社保'), (2, '国保');

CREATE TABLE T_割合 (code INTEGER, name TEXT);
INSERT INTO T_割合 VALUES (1, '1割'), (2, '2割'), (3, '3割');

CREATE TABLE T_機関種別 (code INTEGER, name TEXT);
INSERT INTO T_機関種別 VALUES (1, '医療機関'), (2, '施術所'), (3, '点数区分8'), (4, '点数区分9');
