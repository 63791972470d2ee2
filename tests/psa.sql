-- A small psa database: the panel's tables and columns that the code's queries name, with a few rows.
-- Plain CREATE TABLE and INSERT statements, loaded into an empty database.

CREATE TABLE misc (
    param VARCHAR(255) NOT NULL PRIMARY KEY,
    val VARCHAR(255)
);
INSERT INTO misc (param, val) VALUES ('hmail_password', 'hmail-secret');

CREATE TABLE Components (
    id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    name VARCHAR(255) NOT NULL,
    version VARCHAR(255) NOT NULL
);
INSERT INTO Components (name, version) VALUES ('spamassassin', '3.2.5'), ('tomcat', 'not_installed');

CREATE TABLE domains (
    id INT NOT NULL PRIMARY KEY,
    name VARCHAR(255) NOT NULL,
    dns_zone_id INT NOT NULL DEFAULT 0
);
INSERT INTO domains (id, name, dns_zone_id) VALUES (1, 'example.com', 1), (2, 'example.org', 0), (3, 'example.net', 2);

CREATE TABLE mail (
    id INT NOT NULL PRIMARY KEY,
    mail_name VARCHAR(255) NOT NULL,
    dom_id INT NOT NULL
);
INSERT INTO mail (id, mail_name, dom_id) VALUES (1, 'info', 1), (2, 'sales', 1), (3, 'admin', 3);
