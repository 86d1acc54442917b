-- Tables that the web app's own code reads directly.

-- Public API clients: TokenManagementBack checks their credentials and gives the customer and
-- application that a client id belongs to.
CREATE TABLE IF NOT EXISTS PUBLIC_API_CLIENT (
    CCLIENT_ID       VARCHAR(50)  NOT NULL,
    CCUSTOMER_ID     VARCHAR(50)  NOT NULL,
    CCLIENT_SECRET   VARCHAR(255) NOT NULL,
    CAPPLICATION_ID  VARCHAR(50)  NOT NULL,
    LACTIVE          BIT          NOT NULL DEFAULT 1,
    PRIMARY KEY (CCLIENT_ID, CCUSTOMER_ID)
);

-- Package rows: the package procedures keep them; PackageManagementCLS writes the photo's storage
-- id (STORAGE_DATA_TABLE) into CSTORAGE_ID by reference number and position name, and
-- modifyPackageIn reads it back to replace the photo.
CREATE TABLE IF NOT EXISTS PMT_PACKAGE_IN_DT (
    CREFERENCE_NO   VARCHAR(30)  NOT NULL,
    CPOSITION_NAME  VARCHAR(30)  NOT NULL,
    CSTORAGE_ID     VARCHAR(50)  NOT NULL DEFAULT '',
    PRIMARY KEY (CREFERENCE_NO, CPOSITION_NAME)
);

CREATE TABLE IF NOT EXISTS PMT_PACKAGE_OUT_DT (
    CREFERENCE_NO   VARCHAR(30)  NOT NULL,
    CPOSITION_NAME  VARCHAR(30)  NOT NULL,
    CSTORAGE_ID     VARCHAR(50)  NOT NULL DEFAULT '',
    PRIMARY KEY (CREFERENCE_NO, CPOSITION_NAME)
);

-- The ordering system (OrderingSystemCLS) reads the photo's storage id of a product and of an
-- order straight from these tables; their procedures write them.
CREATE TABLE IF NOT EXISTS OSM_PRODUCT (
    CCOMPANY_ID   VARCHAR(20) NOT NULL,
    CPROPERTY_ID  VARCHAR(20) NOT NULL,
    CVENDOR_ID    VARCHAR(20) NOT NULL,
    CPRODUCT_ID   VARCHAR(20) NOT NULL,
    CSTORAGE_ID   VARCHAR(50),
    PRIMARY KEY (CCOMPANY_ID, CPROPERTY_ID, CVENDOR_ID, CPRODUCT_ID)
);

CREATE TABLE IF NOT EXISTS OST_ORDERING_HD (
    CCOMPANY_ID    VARCHAR(20) NOT NULL,
    CPROPERTY_ID   VARCHAR(20) NOT NULL,
    CVENDOR_ID     VARCHAR(20) NOT NULL,
    CTENANT_ID     VARCHAR(20) NOT NULL,
    CREFERENCE_NO  VARCHAR(30) NOT NULL,
    CSTORAGE_ID    VARCHAR(50),
    PRIMARY KEY (CCOMPANY_ID, CPROPERTY_ID, CVENDOR_ID, CTENANT_ID, CREFERENCE_NO)
);

-- Properties: CommonCLS.getClientSecret reads the partner API's client id and secret key of a
-- property (only the columns the code reads).
CREATE TABLE IF NOT EXISTS BPM_PROPERTY (
    CPROPERTY_ID     VARCHAR(20)  NOT NULL PRIMARY KEY,
    CCORE_CLIENT_ID  VARCHAR(100),
    CCORE_SECRET_KEY VARCHAR(255)
);

-- The images of a facility's rules: getFacilityRules puts each image's URL (STORAGE_DATA_TABLE)
-- where its CIMAGE_ID stands in the rules text.
CREATE TABLE IF NOT EXISTS BFM_FACILITY_RULES_IMAGE (
    CPROPERTY_ID    VARCHAR(20) NOT NULL,
    CFACILITY_CODE  VARCHAR(20) NOT NULL,
    CRULES_CODE     VARCHAR(20) NOT NULL,
    CIMAGE_ID       VARCHAR(50) NOT NULL,
    CSTORAGE_ID     VARCHAR(50) NOT NULL,
    PRIMARY KEY (CPROPERTY_ID, CFACILITY_CODE, CRULES_CODE, CIMAGE_ID)
);
