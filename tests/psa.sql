-- A small psa database: the panel's tables and columns that the code's queries name, with a few rows.
-- Plain CREATE TABLE and INSERT statements, loaded into an empty database.
-- Accounts: the admin with client bob (example.net) and domain example.info; reseller res1 with
-- domain example.org (forwarding) and client alice (subscription example.com with site
-- shop.example.com, mail, a mailing list, a subdomain, PHP settings, an APS app with its database,
-- restricted users and a role); reseller res2 with client carol (example.biz).

CREATE TABLE misc (
    param VARCHAR(255) NOT NULL PRIMARY KEY,
    val VARCHAR(255)
);
INSERT INTO misc (param, val) VALUES ('hmail_password', 'hmail-secret'), ('include_admindumps', 'true'),
    ('subdomain_own_zones', 'true'), ('secure_passwords', 'false');

CREATE TABLE smb_settings (
    name VARCHAR(255) NOT NULL PRIMARY KEY,
    value VARCHAR(255)
);
INSERT INTO smb_settings (name, value) VALUES ('automaticUpdates', 'true'), ('fileSharingEnabled', 'false');

CREATE TABLE Components (
    id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    name VARCHAR(255) NOT NULL,
    version VARCHAR(255) NOT NULL
);
INSERT INTO Components (name, version) VALUES ('spamassassin', '3.2.5'), ('tomcat', 'not_installed');

CREATE TABLE accounts (
    id INT NOT NULL PRIMARY KEY,
    password VARCHAR(255),
    type VARCHAR(10) NOT NULL
);
INSERT INTO accounts (id, password, type) VALUES (1, 'admin-secret', 'plain'), (2, 'res1-secret', 'plain'),
    (3, '$1$res2$crypted', 'crypt'), (4, 'alice-secret', 'plain'), (5, '$1$bob$crypted', 'crypt'), (6, 'carol-sym', 'sym'),
    (10, 'info-secret', 'plain'), (11, 'sales-sym', 'sym'), (12, 'net-secret', 'plain'), (13, 'wp-secret', 'plain'),
    (14, 'netdb-secret', 'plain');

CREATE TABLE Permissions (
    id INT NOT NULL,
    permission VARCHAR(255) NOT NULL,
    value VARCHAR(255)
);
INSERT INTO Permissions (id, permission, value) VALUES (1, 'manage_dns', 'true'), (1, 'create_clients', 'true');

CREATE TABLE clients (
    id INT NOT NULL PRIMARY KEY,
    login VARCHAR(255) NOT NULL,
    type VARCHAR(10) NOT NULL,
    parent_id INT NOT NULL DEFAULT 0,
    account_id INT NOT NULL DEFAULT 0,
    perm_id INT NOT NULL DEFAULT 0,
    pname VARCHAR(255),
    email VARCHAR(255)
);
INSERT INTO clients (id, login, type, parent_id, account_id, perm_id, pname, email) VALUES
    (1, 'admin', 'admin', 0, 1, 1, 'Administrator', 'admin@example.info'),
    (2, 'res1', 'reseller', 1, 2, 0, 'Reseller One', 'res1@example.org'),
    (3, 'res2', 'reseller', 1, 3, 0, 'Reseller Two', 'res2@example.biz'),
    (4, 'alice', 'client', 2, 4, 0, 'Alice', 'alice@example.com'),
    (5, 'bob', 'client', 1, 5, 0, 'Bob', 'bob@example.net'),
    (6, 'carol', 'client', 3, 6, 0, 'Carol', 'carol@example.biz');

CREATE TABLE certificates (
    id INT NOT NULL PRIMARY KEY,
    name VARCHAR(255)
);
INSERT INTO certificates (id, name) VALUES (1, 'example.com'), (2, 'repository');

CREATE TABLE IP_Addresses (
    id INT NOT NULL PRIMARY KEY,
    ip_address VARCHAR(39) NOT NULL,
    ssl_certificate_id INT NOT NULL DEFAULT 0
);
INSERT INTO IP_Addresses (id, ip_address, ssl_certificate_id) VALUES (1, '192.0.2.10', 0), (2, '192.0.2.20', 1), (3, '192.0.2.30', 0);

CREATE TABLE ip_pool (
    cl_id INT NOT NULL,
    ip_address_id INT NOT NULL,
    type VARCHAR(10) NOT NULL
);
INSERT INTO ip_pool (cl_id, ip_address_id, type) VALUES (1, 1, 'shared'), (1, 3, 'shared'), (2, 1, 'shared'),
    (2, 2, 'exclusive'), (3, 1, 'shared'), (4, 2, 'exclusive'), (5, 1, 'shared'), (6, 1, 'shared');

CREATE TABLE IpAddressesCollections (
    ipCollectionId INT NOT NULL,
    ipAddressId INT NOT NULL
);
INSERT INTO IpAddressesCollections (ipCollectionId, ipAddressId) VALUES (1, 2), (2, 2), (3, 1), (4, 1), (5, 3), (6, 1);

CREATE TABLE dns_zone (
    id INT NOT NULL PRIMARY KEY,
    name VARCHAR(255) NOT NULL
);
INSERT INTO dns_zone (id, name) VALUES (1, 'example.com'), (2, 'example.net');

CREATE TABLE dns_recs (
    id INT NOT NULL PRIMARY KEY,
    dns_zone_id INT NOT NULL,
    type VARCHAR(10) NOT NULL,
    host VARCHAR(255) NOT NULL,
    val VARCHAR(255) NOT NULL,
    opt VARCHAR(255) NOT NULL DEFAULT ''
);
INSERT INTO dns_recs (id, dns_zone_id, type, host, val, opt) VALUES (1, 1, 'A', 'example.com.', '192.0.2.20', ''),
    (2, 1, 'MX', 'example.com.', 'mail.example.com.', '10'), (3, 1, 'CNAME', 'wp.example.com.', 'example.com.', ''),
    (4, 1, 'AXFR', '', '', '198.51.100.0/24'), (5, 2, 'A', 'example.net.', '192.0.2.10', '');

CREATE TABLE dns_recs_t (
    id INT NOT NULL PRIMARY KEY,
    type VARCHAR(10) NOT NULL,
    host VARCHAR(255) NOT NULL,
    val VARCHAR(255) NOT NULL,
    opt VARCHAR(255) NOT NULL DEFAULT ''
);
INSERT INTO dns_recs_t (id, type, host, val, opt) VALUES (1, 'A', '<domain>.', '<ip>', ''),
    (2, 'MX', '<domain>.', 'mail.<domain>.', '10'), (3, 'AXFR', '', '', '');

CREATE TABLE domains (
    id INT NOT NULL PRIMARY KEY,
    name VARCHAR(255) NOT NULL,
    displayName VARCHAR(255) NOT NULL,
    cl_id INT NOT NULL DEFAULT 0,
    webspace_id INT NOT NULL DEFAULT 0,
    parentDomainId INT NOT NULL DEFAULT 0,
    htype VARCHAR(10) NOT NULL DEFAULT 'none',
    status INT NOT NULL DEFAULT 0,
    dns_zone_id INT NOT NULL DEFAULT 0
);
INSERT INTO domains (id, name, displayName, cl_id, webspace_id, htype, dns_zone_id) VALUES
    (1, 'example.com', 'example.com', 4, 0, 'vrt_hst', 1), (2, 'example.org', 'example.org', 2, 0, 'std_fwd', 0),
    (3, 'example.net', 'example.net', 5, 0, 'vrt_hst', 2), (4, 'shop.example.com', 'shop.example.com', 4, 1, 'vrt_hst', 0),
    (5, 'example.info', 'example.info', 1, 0, 'vrt_hst', 0), (6, 'example.biz', 'example.biz', 6, 0, 'vrt_hst', 0);

CREATE TABLE domain_aliases (
    id INT NOT NULL PRIMARY KEY,
    dom_id INT NOT NULL,
    name VARCHAR(255) NOT NULL
);
INSERT INTO domain_aliases (id, dom_id, name) VALUES (1, 1, 'example-alias.com');

CREATE TABLE dom_param (
    dom_id INT NOT NULL,
    param VARCHAR(255) NOT NULL,
    val VARCHAR(255)
);
INSERT INTO dom_param (dom_id, param, val) VALUES (1, 'phpSettingsId', '1'), (1, 'stat_ttl', '3'), (4, 'phpSettingsId', '3');

CREATE TABLE Subscriptions (
    id INT NOT NULL PRIMARY KEY,
    object_id INT NOT NULL,
    object_type VARCHAR(10) NOT NULL
);
INSERT INTO Subscriptions (id, object_id, object_type) VALUES (1, 1, 'domain'), (2, 2, 'domain'), (3, 3, 'domain'),
    (4, 5, 'domain'), (5, 6, 'domain');

CREATE TABLE SubscriptionProperties (
    subscription_id INT NOT NULL,
    name VARCHAR(255) NOT NULL,
    value VARCHAR(255)
);
INSERT INTO SubscriptionProperties (subscription_id, name, value) VALUES (1, 'phpSettingsId', '2');

CREATE TABLE Notes (
    id INT NOT NULL PRIMARY KEY,
    text TEXT
);
INSERT INTO Notes (id, text) VALUES (1, 'PHP settings of example.com'), (2, 'PHP settings of the subscription');

CREATE TABLE PhpSettings (
    id INT NOT NULL PRIMARY KEY,
    noteId INT NOT NULL DEFAULT 0
);
INSERT INTO PhpSettings (id, noteId) VALUES (1, 1), (2, 2), (3, 0);

CREATE TABLE PhpSettingsParameters (
    id INT NOT NULL,
    name VARCHAR(255) NOT NULL,
    value VARCHAR(255)
);
INSERT INTO PhpSettingsParameters (id, name, value) VALUES (1, 'memory_limit', '128M'), (1, 'register_globals', 'off'),
    (2, 'max_execution_time', '60'), (3, 'memory_limit', '64M');

CREATE TABLE sys_users (
    id INT NOT NULL PRIMARY KEY,
    login VARCHAR(255) NOT NULL,
    quota BIGINT NOT NULL DEFAULT 0
);
INSERT INTO sys_users (id, login, quota) VALUES (1, 'alice_com', 0), (2, 'bob_net', 104857600), (3, 'shop_com', 0),
    (4, 'info_admin', 0), (5, 'carol_biz', 0), (6, 'webuser1', 0);

CREATE TABLE hosting (
    dom_id INT NOT NULL PRIMARY KEY,
    sys_user_id INT NOT NULL,
    www_root VARCHAR(255) NOT NULL,
    php VARCHAR(5) NOT NULL DEFAULT 'false',
    php_version VARCHAR(10),
    php_handler_type VARCHAR(20),
    php_handler_id VARCHAR(50),
    asp VARCHAR(5) NOT NULL DEFAULT 'false',
    asp_dot_net VARCHAR(5) NOT NULL DEFAULT 'false',
    managed_runtime_version VARCHAR(10),
    ssi VARCHAR(5) NOT NULL DEFAULT 'false',
    perl VARCHAR(5) NOT NULL DEFAULT 'false',
    python VARCHAR(5) NOT NULL DEFAULT 'false',
    miva VARCHAR(5) NOT NULL DEFAULT 'false',
    fp VARCHAR(5) NOT NULL DEFAULT 'false',
    coldfusion VARCHAR(5) NOT NULL DEFAULT 'false',
    webstat VARCHAR(20) NOT NULL DEFAULT 'none',
    webdeploy VARCHAR(5) NOT NULL DEFAULT 'false',
    `ssl` VARCHAR(5) NOT NULL DEFAULT 'false',
    certificate_id INT NOT NULL DEFAULT 0
);
INSERT INTO hosting (dom_id, sys_user_id, www_root, php, php_version, php_handler_type, php_handler_id, asp_dot_net,
    managed_runtime_version, webstat, webdeploy, `ssl`, certificate_id) VALUES
    (1, 1, 'C:\\Inetpub\\vhosts\\example.com\\httpdocs', 'true', '5.3', 'fastcgi', 'fastcgi', 'true', '4.0', 'webalizer', 'true', 'true', 1);
INSERT INTO hosting (dom_id, sys_user_id, www_root, asp, perl) VALUES
    (3, 2, 'C:\\Inetpub\\vhosts\\example.net\\httpdocs', 'false', 'true'),
    (4, 3, 'C:\\Inetpub\\vhosts\\example.com\\shop', 'true', 'false');
INSERT INTO hosting (dom_id, sys_user_id, www_root, php, php_version, php_handler_type, php_handler_id) VALUES
    (5, 4, 'C:\\Inetpub\\vhosts\\example.info\\httpdocs', 'true', '5.2', 'isapi', 'isapi'),
    (6, 5, 'C:\\Inetpub\\vhosts\\example.biz\\httpdocs', 'false', NULL, NULL, NULL);

CREATE TABLE forwarding (
    dom_id INT NOT NULL PRIMARY KEY,
    redirect VARCHAR(255) NOT NULL
);
INSERT INTO forwarding (dom_id, redirect) VALUES (2, 'http://www.example.com/');

CREATE TABLE web_users (
    id INT NOT NULL PRIMARY KEY,
    dom_id INT NOT NULL,
    sys_user_id INT NOT NULL,
    php VARCHAR(5) NOT NULL DEFAULT 'false',
    asp VARCHAR(5) NOT NULL DEFAULT 'false',
    ssi VARCHAR(5) NOT NULL DEFAULT 'false',
    perl VARCHAR(5) NOT NULL DEFAULT 'false',
    python VARCHAR(5) NOT NULL DEFAULT 'false'
);
INSERT INTO web_users (id, dom_id, sys_user_id, php) VALUES (1, 1, 6, 'true');

CREATE TABLE ftp_users (
    id INT NOT NULL PRIMARY KEY,
    dom_id INT NOT NULL,
    sys_user_id INT NOT NULL
);

CREATE TABLE fpse_users (
    id INT NOT NULL PRIMARY KEY,
    dom_id INT NOT NULL,
    sys_user_id INT NOT NULL
);

CREATE TABLE subdomains (
    id INT NOT NULL PRIMARY KEY,
    dom_id INT NOT NULL,
    name VARCHAR(255) NOT NULL,
    `ssl` VARCHAR(5) NOT NULL DEFAULT 'false',
    fp VARCHAR(5) NOT NULL DEFAULT 'false',
    fp_ssl VARCHAR(5) NOT NULL DEFAULT 'false',
    fp_enable VARCHAR(5) NOT NULL DEFAULT 'false'
);
INSERT INTO subdomains (id, dom_id, name, `ssl`) VALUES (1, 1, 'blog', 'true');

CREATE TABLE disk_usage (
    dom_id INT NOT NULL PRIMARY KEY,
    httpdocs BIGINT NOT NULL DEFAULT 0,
    httpsdocs BIGINT NOT NULL DEFAULT 0,
    subdomains BIGINT NOT NULL DEFAULT 0,
    web_users BIGINT NOT NULL DEFAULT 0,
    anonftp BIGINT NOT NULL DEFAULT 0,
    webapps BIGINT NOT NULL DEFAULT 0,
    mailboxes BIGINT NOT NULL DEFAULT 0,
    maillists BIGINT NOT NULL DEFAULT 0,
    mysql_dbases BIGINT NOT NULL DEFAULT 0,
    mssql_dbases BIGINT NOT NULL DEFAULT 0
);
INSERT INTO disk_usage (dom_id, httpdocs, subdomains, mailboxes, mysql_dbases) VALUES (1, 1000, 200, 3000, 500), (3, 100, 0, 50, 20);

CREATE TABLE parameters (
    id INT NOT NULL,
    parameter VARCHAR(255) NOT NULL,
    value VARCHAR(255)
);
INSERT INTO parameters (id, parameter, value) VALUES (1, 'webmail_type', 'horde');

CREATE TABLE DomainServices (
    id INT NOT NULL PRIMARY KEY,
    dom_id INT NOT NULL,
    type VARCHAR(10) NOT NULL,
    status INT NOT NULL DEFAULT 0,
    parameters_id INT NOT NULL DEFAULT 0,
    ipCollectionId INT NOT NULL DEFAULT 0
);
INSERT INTO DomainServices (id, dom_id, type, parameters_id, ipCollectionId) VALUES (1, 1, 'website', 0, 1),
    (2, 1, 'mail', 1, 2), (3, 1, 'maillist', 0, 2), (4, 2, 'website', 0, 3), (5, 3, 'website', 0, 4),
    (6, 3, 'mail', 0, 4), (7, 4, 'website', 0, 1), (8, 5, 'website', 0, 5), (9, 6, 'website', 0, 6);

CREATE TABLE webapps (
    id INT NOT NULL PRIMARY KEY,
    domain_service_id INT NOT NULL
);

CREATE TABLE iisapppools (
    id INT NOT NULL PRIMARY KEY,
    ownerType VARCHAR(10) NOT NULL
);
INSERT INTO iisapppools (id, ownerType) VALUES (1, 'domain');

CREATE TABLE iisapppooldomains (
    poolId INT NOT NULL,
    domainId INT NOT NULL
);
INSERT INTO iisapppooldomains (poolId, domainId) VALUES (1, 1);

CREATE TABLE mail (
    id INT NOT NULL PRIMARY KEY,
    mail_name VARCHAR(255) NOT NULL,
    dom_id INT NOT NULL,
    account_id INT NOT NULL DEFAULT 0,
    userId INT NOT NULL DEFAULT 0
);
INSERT INTO mail (id, mail_name, dom_id, account_id, userId) VALUES (1, 'info', 1, 10, 0), (2, 'sales', 1, 11, 2), (3, 'admin', 3, 12, 0);

CREATE TABLE mn_param (
    mn_id INT NOT NULL,
    param VARCHAR(255) NOT NULL,
    val VARCHAR(255)
);
INSERT INTO mn_param (mn_id, param, val) VALUES (1, 'antivir_incoming', 'true');

CREATE TABLE sa_conf (
    mailname VARCHAR(255) NOT NULL PRIMARY KEY,
    flt_enabled VARCHAR(10) NOT NULL DEFAULT ''
);
INSERT INTO sa_conf (mailname, flt_enabled) VALUES ('info@example.com', 'both');

CREATE TABLE maillists (
    id INT NOT NULL PRIMARY KEY,
    dom_id INT NOT NULL,
    name VARCHAR(255) NOT NULL
);
INSERT INTO maillists (id, dom_id, name) VALUES (1, 1, 'news');

CREATE TABLE DatabaseServers (
    id INT NOT NULL PRIMARY KEY,
    type VARCHAR(10) NOT NULL,
    host VARCHAR(255) NOT NULL,
    port INT NOT NULL,
    admin_login VARCHAR(255) NOT NULL,
    admin_password VARCHAR(255),
    server_version VARCHAR(20)
);
INSERT INTO DatabaseServers (id, type, host, port, admin_login, admin_password, server_version) VALUES
    (1, 'mysql', 'localhost', 3306, 'admin', 'dbadmin-secret', '5.5.30'),
    (2, 'mssql', '.\\MSSQLSERVER', 1433, 'sa', 'sa-secret', '10.50.1600');

CREATE TABLE data_bases (
    id INT NOT NULL PRIMARY KEY,
    name VARCHAR(255) NOT NULL,
    type VARCHAR(10) NOT NULL,
    db_server_id INT NOT NULL,
    dom_id INT NOT NULL
);
INSERT INTO data_bases (id, name, type, db_server_id, dom_id) VALUES (1, 'wordpress_1', 'mysql', 1, 1), (2, 'netdb', 'mysql', 1, 3), (3, 'wordpress_2', 'mysql', 1, 1);

CREATE TABLE db_users (
    id INT NOT NULL PRIMARY KEY,
    login VARCHAR(255) NOT NULL,
    db_id INT NOT NULL,
    account_id INT NOT NULL DEFAULT 0
);
INSERT INTO db_users (id, login, db_id, account_id) VALUES (1, 'wp_user', 1, 13), (2, 'netdbuser', 2, 14);

CREATE TABLE apsResources (
    id INT NOT NULL PRIMARY KEY,
    pleskId INT NOT NULL,
    pleskType VARCHAR(20) NOT NULL
);
INSERT INTO apsResources (id, pleskId, pleskType) VALUES (1, 1, 'hosting'), (2, 1, 'db');

CREATE TABLE apsPackages (
    id INT NOT NULL PRIMARY KEY,
    name VARCHAR(255) NOT NULL,
    version VARCHAR(20) NOT NULL,
    `release` VARCHAR(20) NOT NULL,
    registryUid VARCHAR(255) NOT NULL
);
INSERT INTO apsPackages (id, name, version, `release`, registryUid) VALUES (1, 'WordPress', '3.5', '1', 'wordpress-uid');

CREATE TABLE Templates (
    id INT NOT NULL PRIMARY KEY,
    name VARCHAR(255) NOT NULL,
    type VARCHAR(20) NOT NULL
);
INSERT INTO Templates (id, name, type) VALUES (1, 'Default Domain', 'domain'), (2, 'Default Reseller', 'reseller');

CREATE TABLE TmplData (
    tmpl_id INT NOT NULL,
    element VARCHAR(255) NOT NULL,
    value VARCHAR(255)
);
INSERT INTO TmplData (tmpl_id, element, value) VALUES (1, 'max_box', '100'), (1, 'phpSettingsId', '2'),
    (1, 'ip_pool_id', '1'), (2, 'max_cl', '10');

CREATE TABLE smb_roles (
    id INT NOT NULL PRIMARY KEY,
    name VARCHAR(255) NOT NULL
);
INSERT INTO smb_roles (id, name) VALUES (1, 'Webmaster');

CREATE TABLE smb_users (
    id INT NOT NULL PRIMARY KEY,
    login VARCHAR(255) NOT NULL,
    password VARCHAR(255),
    passwordType VARCHAR(10) NOT NULL,
    roleId INT NOT NULL,
    subscriptionDomainId INT NOT NULL DEFAULT 0
);
INSERT INTO smb_users (id, login, password, passwordType, roleId, subscriptionDomainId) VALUES
    (1, 'john', 'am9obi1zZWNyZXQ=', 'sym', 1, 1), (2, 'sales@example.com', 'sales-secret', 'plain', 1, 0);

CREATE TABLE smb_serviceProviders (
    id INT NOT NULL PRIMARY KEY,
    classname VARCHAR(255) NOT NULL
);
INSERT INTO smb_serviceProviders (id, classname) VALUES (1, 'Smb_Service_Provider_Aps');

CREATE TABLE smb_serviceInstances (
    id INT NOT NULL PRIMARY KEY,
    serviceProviderId INT NOT NULL,
    description VARCHAR(255),
    externalId VARCHAR(255)
);
INSERT INTO smb_serviceInstances (id, serviceProviderId, description, externalId) VALUES (1, 1, 'WordPress on example.com', 'wordpress-1');

CREATE TABLE smb_servicePermissions (
    id INT NOT NULL PRIMARY KEY,
    serviceInstanceId INT NOT NULL,
    serviceProviderId INT NOT NULL,
    permissionCode VARCHAR(255) NOT NULL,
    class VARCHAR(255)
);
INSERT INTO smb_servicePermissions (id, serviceInstanceId, serviceProviderId, permissionCode, class) VALUES (1, 1, 1, 'access', 'Aps');

CREATE TABLE smb_roleServicePermissions (
    roleId INT NOT NULL,
    servicePermissionId INT NOT NULL
);
INSERT INTO smb_roleServicePermissions (roleId, servicePermissionId) VALUES (1, 1);

CREATE TABLE smb_userServicePermissions (
    userId INT NOT NULL,
    servicePermissionId INT NOT NULL
);
INSERT INTO smb_userServicePermissions (userId, servicePermissionId) VALUES (1, 1);

CREATE TABLE smb_servicePermissionAccounts (
    servicePermissionId INT NOT NULL,
    userId INT NOT NULL,
    externalId VARCHAR(255)
);
