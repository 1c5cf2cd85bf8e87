CREATE TABLE acceso (url_ws TEXT, key TEXT);
