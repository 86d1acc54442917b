-- Tables that the web app's own code reads directly (values always go in as parameters).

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

-- Properties: CommonCLS.getClientSecret reads the partner API's client id and secret key of a
-- property (only the columns the code reads).
CREATE TABLE IF NOT EXISTS BPM_PROPERTY (
    CPROPERTY_ID     VARCHAR(20)  NOT NULL PRIMARY KEY,
    CCORE_CLIENT_ID  VARCHAR(100),
    CCORE_SECRET_KEY VARCHAR(255)
);
