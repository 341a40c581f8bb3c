-- Stand-in for the site's databases (median and suivi_production): only the tables and columns
-- that MailCueillette reads or writes, with the types its own SQL implies. It names no database:
-- load it into the database of your choice, e.g. mysql mc_test < stubs/median.sql, and let
-- Nom_BDD and SuiviProdBDD both name that database.
-- Columns added by PrepareMedianWeb are left to it.

-- x_id is compared to an empty string by CheckBDD, so it is never NULL
CREATE TABLE f_config (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_id VARCHAR(20) NOT NULL DEFAULT '',
  x_poste VARCHAR(20) NOT NULL DEFAULT '',
  x_cle VARCHAR(20) NOT NULL DEFAULT '',
  x_prop VARCHAR(40) NOT NULL DEFAULT '',
  x_type CHAR(1) NOT NULL DEFAULT 'C',
  x_val VARCHAR(255) NOT NULL DEFAULT '',
  x_lib_tree VARCHAR(255) NOT NULL DEFAULT '',
  x_chp_type VARCHAR(10) NOT NULL DEFAULT '',
  x_chp_info VARCHAR(10) NOT NULL DEFAULT '',
  x_ordre INT NOT NULL DEFAULT 0
);

CREATE TABLE f_poste (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_poste VARCHAR(20) NOT NULL DEFAULT '',
  x_code VARCHAR(64) NULL DEFAULT NULL,
  CONSTRAINT f_poste_code_unique UNIQUE KEY (x_code)
);

CREATE TABLE f_user (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_user VARCHAR(20) NOT NULL DEFAULT '',
  x_passwd VARCHAR(255) NOT NULL DEFAULT '',
  x_profil VARCHAR(20) NOT NULL DEFAULT '',
  x_desc VARCHAR(20) NULL DEFAULT '',
  x_service VARCHAR(20) NULL DEFAULT '',
  x_tcreat DATETIME NULL,
  x_tlogin DATETIME NULL,
  x_astup TINYINT(1) NOT NULL DEFAULT 1,
  x_login VARCHAR(100) NULL DEFAULT '',
  x_badge VARCHAR(16) NULL DEFAULT '',
  x_inventaire TINYINT(1) NOT NULL DEFAULT 1,
  x_email VARCHAR(320) NULL DEFAULT '',
  x_import_flag TINYINT(1) NOT NULL DEFAULT 0,
  x_maintenance TINYINT(1) NOT NULL DEFAULT 0,
  x_lang VARCHAR(10) NULL DEFAULT '',
  x_retry INT(11) NULL DEFAULT 0,
  x_passwd_web VARCHAR(320) NULL DEFAULT '',
  x_is_enabled TINYINT(1) NOT NULL DEFAULT 1,
  x_is_temporary TINYINT(1) NOT NULL DEFAULT 1
);

CREATE TABLE f_mag (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_mag VARCHAR(20) NOT NULL DEFAULT '',
  x_type_mag VARCHAR(20) NOT NULL DEFAULT '',
  x_eco_type CHAR(1) NOT NULL DEFAULT '',
  x_inhiber CHAR(1) NOT NULL DEFAULT '0'
);

CREATE TABLE f_espace (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_mag VARCHAR(20) NOT NULL DEFAULT '',
  x_poste VARCHAR(20) NOT NULL DEFAULT '',
  x_alloc TINYINT(1) NOT NULL DEFAULT 0,
  x_service TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE f_stock (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_mag VARCHAR(20) NOT NULL DEFAULT '',
  x_adr VARCHAR(40) NOT NULL DEFAULT ''
);

CREATE TABLE f_liste (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_liste VARCHAR(60) NOT NULL DEFAULT '',
  x_mode CHAR(1) NOT NULL DEFAULT '',
  x_etat CHAR(1) NOT NULL DEFAULT '',
  x_tcreat DATETIME NULL,
  x_id_plateau INT NOT NULL DEFAULT 0,
  x_adr_pilulier VARCHAR(40) NOT NULL DEFAULT ''
);

CREATE TABLE f_item (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_liste VARCHAR(60) NOT NULL DEFAULT '',
  x_mode CHAR(1) NOT NULL DEFAULT ''
);

CREATE TABLE f_item_w (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_liste VARCHAR(60) NOT NULL DEFAULT '',
  x_mode CHAR(1) NOT NULL DEFAULT ''
);

CREATE TABLE f_gpao (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_type_mvt CHAR(1) NOT NULL DEFAULT '',
  x_etat CHAR(1) NOT NULL DEFAULT '',
  x_qte INT NOT NULL DEFAULT 0,
  x_solde INT NOT NULL DEFAULT 0,
  x_chrono DATETIME NULL
);

CREATE TABLE f_log_echange_automate (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_chrono DATETIME NULL,
  x_poste VARCHAR(20) NULL DEFAULT 'ACCED_ST1',
  x_variable VARCHAR(100) NOT NULL DEFAULT '',
  x_valeur TEXT NULL,
  INDEX x_poste_idx (x_poste)
);

CREATE TABLE f_wsclient_erreur (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_chrono DATETIME NULL
);

CREATE TABLE f_liste_valide (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_chrono DATETIME NULL
);

CREATE TABLE f_item_valide (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_pk_liste INT NOT NULL DEFAULT 0
);

CREATE TABLE f_item_svg (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_chrono DATETIME NULL
);

CREATE TABLE f_log_printer (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_chrono DATETIME NULL
);

CREATE TABLE f_log_echange_riedl (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_chrono DATETIME NULL
);

CREATE TABLE f_histo (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY
);

-- suivi_production: x_date_j is read back as the text 'yyyy-mm-dd'
CREATE TABLE f_compteur_api (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_date_j VARCHAR(10) NOT NULL DEFAULT '',
  x_id_compteur VARCHAR(10) NOT NULL DEFAULT '',
  x_compteur INT NOT NULL DEFAULT 0
);

CREATE TABLE f_compteur_du_jour (
  x_pk INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  x_chrono DATETIME NULL,
  x_poste VARCHAR(20) NOT NULL DEFAULT '',
  x_Coupe INT NOT NULL DEFAULT 0
);
