-- Schema of the cvc customer/licence database that ElvaRia.License reads (connection string "cvc").
-- Only the tables and columns its SQL names. Types give what DataReaderExtension.GetValueOrDefault<T>
-- unboxes to: INT -> int, DATE -> DateTime, VARCHAR -> string. "deleted" flags hold '0' (live) or '1'.
-- Load:  mariadb cvc < cvc.sql

CREATE TABLE IF NOT EXISTS cv_country (
    country_id      INT NOT NULL PRIMARY KEY,
    name            VARCHAR(100) NOT NULL
);

CREATE TABLE IF NOT EXISTS cv_state (
    state_id        INT NOT NULL PRIMARY KEY,
    name            VARCHAR(100) NOT NULL,
    country_id      INT NOT NULL
);

CREATE TABLE IF NOT EXISTS cv_institution (
    institution_id  INT NOT NULL PRIMARY KEY,
    name            VARCHAR(100) NOT NULL
);

-- office_id: 1 AU, 2 UK, 3 NZ, 4 CA (CountryOfficeCode).
CREATE TABLE IF NOT EXISTS cv_customer (
    customer_id     INT NOT NULL PRIMARY KEY,
    name            VARCHAR(200) NULL,
    state_id        INT NOT NULL DEFAULT 0,
    office_id       INT NULL,
    institution_id  INT NULL,
    address_1       VARCHAR(200) NULL,
    address_2       VARCHAR(200) NULL,
    suburb          VARCHAR(100) NULL,
    postcode        VARCHAR(20) NULL,
    ship_addr_1     VARCHAR(200) NULL,
    ship_addr_2     VARCHAR(200) NULL,
    ship_suburb     VARCHAR(100) NULL,
    ship_postcode   VARCHAR(20) NULL,
    deleted         CHAR(1) NOT NULL DEFAULT '0'
);

-- lic_type_id: 1/2 Library (standalone), 4 Discovery, 5 Access Manager, 7 4Learning, 13 Library (child),
-- 14 CVDL, 19 LibraryHD+, 20 Getty Images, 21 Online HD, 22 working space, 23/24/25 cloud 50 GB/100 GB/1 TB,
-- 27 single sign-on, 33 primary collection, 34 Curriculum Library Plus; subtype_id 1 primary, 2 secondary,
-- 3 tertiary. parent_id 0: a legacy top-level licence; otherwise the child licence of a parent licence.
-- type: 'Trial' or another value (a paid licence); NULL counts as a trial.
CREATE TABLE IF NOT EXISTS cv_license (
    lic_id          INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    customer_id     INT NOT NULL,
    lic_type_id     INT NOT NULL,
    subtype_id      INT NOT NULL DEFAULT 0,
    parent_id       INT NOT NULL DEFAULT 0,
    name            VARCHAR(200) NULL,
    lic_key         VARCHAR(100) NULL,
    type            VARCHAR(20) NULL,
    expire_date     DATE NULL,
    deleted         CHAR(1) NOT NULL DEFAULT '0',
    KEY ix_license_customer (customer_id, lic_type_id)
);

CREATE TABLE IF NOT EXISTS cv_inv_product (
    inv_prod_id     INT NOT NULL PRIMARY KEY,
    name            VARCHAR(200) NULL,
    is_deleted      CHAR(1) NOT NULL DEFAULT '0'
);

CREATE TABLE IF NOT EXISTS cv_inv (
    inv_id          INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    customer_id     INT NOT NULL,
    inv_date        DATE NULL,
    inv_total       DECIMAL(12,2) NOT NULL DEFAULT 0,
    deleted         CHAR(1) NOT NULL DEFAULT '0'
);

CREATE TABLE IF NOT EXISTS cv_inv_item (
    inv_item_id     INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    inv_id          INT NOT NULL,
    inv_product_id  INT NOT NULL,
    sub_total       DECIMAL(12,2) NOT NULL DEFAULT 0,
    deleted         CHAR(1) NOT NULL DEFAULT '0'
);

-- Item codes of the central content libraries (LibraryData.CentralDataService); library_key is the
-- key ContentRepository.GetContentLibrary gives each library name.
CREATE TABLE IF NOT EXISTS cv_library_item (
    library_key     INT NOT NULL,
    item_code       VARCHAR(50) NOT NULL,
    deleted         CHAR(1) NOT NULL DEFAULT '0',
    PRIMARY KEY (library_key, item_code)
);
