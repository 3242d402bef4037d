CREATE TABLE connection_type (id INTEGER PRIMARY KEY, format TEXT NOT NULL);
INSERT INTO connection_type (id, format) VALUES (1, 'Host=%SERVER%;Database=%CAT%;Username=%UID%;Password=%PWD%');
CREATE TABLE master (security_on INTEGER NOT NULL);
INSERT INTO master (security_on) VALUES (0);
CREATE TABLE reports (id INTEGER PRIMARY KEY, tenant_code TEXT NOT NULL DEFAULT '', name TEXT NOT NULL);
CREATE TABLE requests (id INTEGER PRIMARY KEY);
CREATE TABLE users (tenant_code TEXT NOT NULL DEFAULT '', user_name TEXT NOT NULL, password TEXT NOT NULL DEFAULT '', PRIMARY KEY (tenant_code, user_name));
