-- 代替品: Oracle のデータ辞書ビュー USER_TAB_COLUMNS（今のスキーマの表名・列名）を MariaDB の information_schema から作る。
CREATE OR REPLACE VIEW USER_TAB_COLUMNS AS
  SELECT TABLE_NAME, COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE();
