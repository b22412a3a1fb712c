-- Sp_dbv50sql: the tables that the import wizard reads and writes.
CREATE TABLE Ｔ＿基本情報 (
    蔵書スタート番号 BIGINT NULL,
    蔵書エンド番号 BIGINT NULL,
    CD有無 INT NULL,
    Cute_CD INT NULL
);
INSERT INTO Ｔ＿基本情報 (蔵書スタート番号, 蔵書エンド番号, CD有無, Cute_CD) VALUES (1, NULL, 0, 0);

CREATE TABLE Ｔ＿図書 (
    ID INT NOT NULL,
    登録番号 BIGINT NULL,
    受入日 DATETIME NULL,
    媒体種別CD NVARCHAR(10) NULL,
    媒体種別 NVARCHAR(255) NULL,
    分類記号 NVARCHAR(10) NULL,
    分類 NVARCHAR(10) NULL,
    図書記号 NVARCHAR(10) NULL,
    巻冊記号 NVARCHAR(10) NULL,
    請求番号 NVARCHAR(50) NULL,
    財源 NVARCHAR(40) NULL,
    受入先 NVARCHAR(60) NULL,
    価格 INT NULL,
    保管場所 NVARCHAR(40) NULL,
    別置記号 NVARCHAR(6) NULL,
    備考 NVARCHAR(100) NULL,
    付記事項 NVARCHAR(510) NULL,
    注記 NVARCHAR(510) NULL,
    除籍フラグ BIT NULL,
    除籍年月日 DATETIME NULL,
    除籍番号 NVARCHAR(8) NULL,
    除籍理由 NVARCHAR(255) NULL,
    不明図書フラグ BIT NULL,
    不明日 DATETIME NULL,
    不明理由 NVARCHAR(255) NULL,
    不明図書回数 INT NULL,
    帯出禁止フラグ BIT NULL,
    バーコード印刷済フラグ BIT NULL,
    背ラベル印刷済フラグ BIT NULL,
    任意項目 NVARCHAR(255) NULL,
    点検フラグ BIT NULL,
    選択 BIT NULL
);

CREATE TABLE Ｔ＿図書詳細 (
    ID INT NOT NULL,
    ISBN NVARCHAR(20) NULL,
    書名 NVARCHAR(255) NULL,
    書名かな NVARCHAR(255) NULL,
    副書名 NVARCHAR(255) NULL,
    副書名かな NVARCHAR(255) NULL,
    叢書名等 NVARCHAR(255) NULL,
    叢書名等かな NVARCHAR(255) NULL,
    著者名 NVARCHAR(255) NULL,
    著者名かな NVARCHAR(255) NULL,
    出版社 NVARCHAR(80) NULL,
    版年 INT NULL,
    頁数 NVARCHAR(50) NULL,
    判型 NVARCHAR(50) NULL,
    本体価格 INT NULL,
    TRCMARCNO NVARCHAR(255) NULL,
    内容紹介 NVARCHAR(1000) NULL,
    件名 NVARCHAR(1000) NULL
);
