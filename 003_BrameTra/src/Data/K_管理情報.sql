-- K_管理情報 (the one-row management table the library reads through PropDB) and the master
-- tables PropDB looks up, with the columns this library uses; the upload tables and columns
-- FcFsMigration's ProgramDbStoreCommand writes, and T_バイナリ, which its BinaryMigrationCommand
-- moves to FILESTREAM. Run once on a new database, before fc._AdoObj_ReNew writes the first row.
CREATE TABLE [K_管理情報] (
  [更新キー] nvarchar(50) NOT NULL DEFAULT (NEWID()) PRIMARY KEY,
  [登録番号] int NULL,
  [初期インストール日時] datetime NULL,
  [インストール日時] datetime NULL,
  [プログラムアップロード日付] datetime NULL,
  [居宅版_最新プログラムアップロード日付] datetime NULL,
  [施設系_最新プログラムアップロード日付] datetime NULL,
  [認証期限日付] datetime NULL,
  [基準年月作成期限日付] datetime NULL,
  [前回取込日時] datetime NULL,
  [前回標準バックアップ日時] datetime NULL,
  [解約用新規インストール日時] datetime NULL,
  [前回バージョンアップ確認日時] datetime NULL,
  [常駐ソフト_最新プログラムアップロード日付] datetime NULL,
  [レコード更新情報] datetime NULL,
  [更新ユーザー情報] nvarchar(50) NULL,
  [プログラム更新中フラグ] nvarchar(10) NULL,
  [HA_認証番号] nvarchar(50) NULL,
  [Ver7認証番号] nvarchar(50) NULL,
  [Ver6認証番号] nvarchar(50) NULL,
  [事業所番号] nvarchar(50) NULL,
  [解約コード] nvarchar(50) NULL,
  [でんそう君UserId] nvarchar(50) NULL,
  [でんそう君Password] nvarchar(50) NULL,
  [居宅版_最新バージョン番号] nvarchar(50) NULL,
  [施設系_最新バージョン番号] nvarchar(50) NULL,
  [更新直前バージョン番号] nvarchar(50) NULL,
  [常駐ソフト_最新バージョン番号] nvarchar(50) NULL,
  [クラウドID] nvarchar(100) NULL,
  [クラウドコード1] nvarchar(100) NULL,
  [クラウドコード2] nvarchar(100) NULL,
  [データ更新情報_GH版と特定施設版の部屋情報キー更新_更新日] nvarchar(100) NULL,
  [データ更新情報_Patch_M_履歴_Seq番号修正_修正日] nvarchar(100) NULL,
  [データ更新情報_Patch_通所系計画書_プログラムに昼食セット_修正日] nvarchar(100) NULL,
  [データ更新情報_fennezo_施設系_食事情報初期値_設定_更新日] nvarchar(100) NULL,
  [データ更新情報_ケア記録_初期値登録_更新日] nvarchar(100) NULL,
  [データ更新情報_バイナリ_FS移行] nvarchar(100) NULL,
  [データ更新情報_保険外サービス移行_更新日] nvarchar(100) NULL,
  [データ更新情報_利用者基本_被保険者証情報再セット_更新日] nvarchar(100) NULL,
  [データ更新情報_利用者情報サービス種類セット_更新日] nvarchar(100) NULL,
  [データ更新情報_医療訪問看護初期値情報_更新日] nvarchar(100) NULL,
  [データ更新情報_売掛入金_未収金平成23年以前を削除_更新日] nvarchar(100) NULL,
  [データ更新情報_居宅サービス計画_モニタリング_リストに表示する更新日修正_更新日] nvarchar(100) NULL,
  [データ更新情報_島村_ヒストリーコンボ項目セット_更新日] nvarchar(100) NULL,
  [データ更新情報_島村_日誌_基本フォーマットセット_更新日] nvarchar(100) NULL,
  [データ更新情報_平成26年度4月報酬改定_介護保険分_請求再計算_更新日] nvarchar(100) NULL,
  [データ更新情報_排泄記録_排泄項目_初期値登録_登録日] nvarchar(100) NULL,
  [データ更新情報_支払い方法の集金を現金集金へ変更_更新日] nvarchar(100) NULL,
  [データ更新情報_施設区分_再設定_更新日] nvarchar(100) NULL,
  [データ更新情報_日勤夜勤_初期値登録_更新日] nvarchar(100) NULL,
  [データ更新情報_特養_定員区分_再設定_更新日] nvarchar(100) NULL,
  [データ更新情報_計画書2_キー附番] nvarchar(100) NULL,
  [データ更新情報_認証期限再計算_更新日] nvarchar(100) NULL,
  [データ更新情報_選択項目_データ移行] nvarchar(100) NULL,
  [データ更新情報_部屋スケジュール_居住の種類変更_更新日] nvarchar(100) NULL,
  [データ更新情報_食事_水分摂取_初期値登録] nvarchar(100) NULL,
  [データ更新情報_食事時間_初期値登録_更新日] nvarchar(100) NULL,
  [データ更新情報_食費_食事一日分データ移行_更新日] nvarchar(100) NULL,
  [バージョンアップ更新履歴] nvarchar(max) NULL
)
GO
CREATE TABLE [M_登録情報_職員] (
  [職員コード] nvarchar(20) NOT NULL PRIMARY KEY
)
GO
CREATE TABLE [M_登録情報_サービス事業者] (
  [事業所番号] nvarchar(10) NOT NULL PRIMARY KEY,
  [名称] nvarchar(100) NULL
)
GO
CREATE TABLE [M_初期値情報] (
  [自動WEBバックアップサービスフラグ] nvarchar(10) NULL
)
GO
INSERT INTO [M_初期値情報] ([自動WEBバックアップサービスフラグ]) VALUES (NULL)
GO
CREATE TABLE [K_アップロード] (
  [更新キー] uniqueidentifier NOT NULL,
  [レコード作成情報] datetime NULL,
  [レコード更新情報] datetime NULL,
  [更新ユーザー情報] nvarchar(50) NULL,
  [Seq番号] int NOT NULL,
  [データ情報] nvarchar(max) NULL
)
GO
CREATE TABLE [K_アップロード_常駐ソフト] (
  [更新キー] uniqueidentifier NOT NULL,
  [レコード作成情報] datetime NULL,
  [レコード更新情報] datetime NULL,
  [更新ユーザー情報] nvarchar(50) NULL,
  [Seq番号] int NOT NULL,
  [データ情報] nvarchar(max) NULL
)
GO
CREATE TABLE [T_バイナリ] (
  [レコード作成情報] nvarchar(255) NULL,
  [レコード更新情報] nvarchar(255) NULL,
  [レコード削除情報] nvarchar(255) NULL,
  [更新キー] uniqueidentifier NOT NULL DEFAULT (NEWID()),
  [更新ユーザー情報] nvarchar(255) NULL,
  [ファイル名] nvarchar(255) NULL,
  [キー] nvarchar(255) NULL,
  [データ] varbinary(max) NULL
)
GO
