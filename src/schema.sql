-- Tables and views that the library reads and writes (PostgreSQL). The library does not create
-- them: run.sh loads this file into the test database.
CREATE TABLE user_group (id integer PRIMARY KEY, i_name varchar(100) NOT NULL, status integer NOT NULL);
CREATE TABLE sys_user (id integer PRIMARY KEY, user_name varchar(50) NOT NULL, full_name varchar(100) NOT NULL, id_group integer);
CREATE TABLE sys_user_roles (id_user integer NOT NULL, id_depart integer, id_group integer NOT NULL);
CREATE TABLE user_rights (id_user integer NOT NULL, id_privilege integer NOT NULL);
CREATE TABLE group_rights (id_privilege integer NOT NULL, id_group integer NOT NULL);
CREATE TABLE privileges_list (id_privilege integer PRIMARY KEY, id_secure integer NOT NULL, base_privilege integer NOT NULL,
  name varchar(255), access_character integer);
CREATE TABLE objects_lists (id_privilege integer NOT NULL, id_object integer NOT NULL);
CREATE TABLE classes_list (id_class integer PRIMARY KEY, name varchar(100) NOT NULL, description varchar(255),
  table_name varchar(100), id_field_name varchar(100), current_id integer);
CREATE TABLE secure_classes (id_secure integer PRIMARY KEY);

CREATE VIEW secv_secure_classes_Attributes AS
  SELECT id_class, name, description, table_name, id_field_name FROM classes_list
  WHERE id_class IN (SELECT id_secure FROM secure_classes);
CREATE VIEW secv_users_privileges AS
  SELECT r.id_user, c.name AS class_name, p.base_privilege
  FROM user_rights r JOIN privileges_list p ON p.id_privilege = r.id_privilege JOIN classes_list c ON c.id_class = p.id_secure;
CREATE VIEW secv_groups_privileges AS
  SELECT r.id_group, c.name AS class_name, p.base_privilege
  FROM group_rights r JOIN privileges_list p ON p.id_privilege = r.id_privilege JOIN classes_list c ON c.id_class = p.id_secure;

CREATE TABLE tables (id integer PRIMARY KEY, table_name varchar(100) NOT NULL, id_field_name varchar(100) NOT NULL);
CREATE TABLE related_tables (id_table integer NOT NULL, id_rel_table integer NOT NULL, field_name varchar(100) NOT NULL,
  is_field_numeric integer, sql_code varchar(1000), for_change integer);

-- The installer's account, id 1, on which the security manager falls back for an unknown user.
INSERT INTO user_group (id, i_name, status) VALUES (1, 'Administrators', 1);
INSERT INTO sys_user (id, user_name, full_name, id_group) VALUES (1, 'Inst', 'Installer', 1);
INSERT INTO sys_user_roles (id_user, id_depart, id_group) VALUES (1, NULL, 1);
