-- W_DOC_RIDOC: フォルダ・文書の構成(処理ID 0)
CREATE TABLE W_DOC_RIDOC (
    ノードレベル int,
    ノード番号 int,
    親ノード番号 int,
    フォルダ区分 nvarchar(1),
    文書番号 nvarchar(255),
    文章タイトル nvarchar(255),
    RidocID nvarchar(255),
    作成日付 nvarchar(8),
    作成時刻 nvarchar(6),
    作成PGM nvarchar(20),
    更新日付 nvarchar(8),
    更新時刻 nvarchar(6),
    更新PGM nvarchar(20)
);

-- W_DOC_RIDOC_FILE: 文書のPDFファイル(処理ID 1)
CREATE TABLE W_DOC_RIDOC_FILE (
    セッションID nvarchar(255),
    RidocID nvarchar(255),
    ファイル番号 int,
    ファイル名 nvarchar(255),
    ファイルフルパス nvarchar(1000),
    作成日付 nvarchar(8),
    作成時刻 nvarchar(6),
    作成PGM nvarchar(20),
    更新日付 nvarchar(8),
    更新時刻 nvarchar(6),
    更新PGM nvarchar(20)
);
