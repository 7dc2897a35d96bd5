CREATE TABLE IF NOT EXISTS clientes (id_client INTEGER);
CREATE TABLE IF NOT EXISTS messages (id_client INTEGER, id_mess INTEGER);
CREATE TABLE IF NOT EXISTS operators (operator_name TEXT, password TEXT, str_mess TEXT);
CREATE TABLE IF NOT EXISTS operatorsweb (id_operator INTEGER, operator_name TEXT, str_mess TEXT, user_option TEXT, disconusers TEXT);
