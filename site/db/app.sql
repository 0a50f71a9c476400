-- Application data (connection 01, APPDB) on MariaDB, for the example screens and reports.
create table if not exists cities (
  id int auto_increment primary key,
  name varchar(100) not null
);
create table if not exists customers (
  id int auto_increment primary key,
  rowid varchar(30),
  name varchar(100),
  city varchar(100),
  birthdate date,
  notes text
);
insert ignore into cities (id, name) values (1, 'Lima'), (2, 'Quito'), (3, 'Bogota');
insert ignore into customers (id, name, city, birthdate, notes) values
  (1, 'Ann Lee', 'Lima', '1990-05-01', 'First customer'),
  (2, 'Bob Stone', 'Quito', '1985-11-23', ''),
  (3, 'Carla Ruiz', 'Lima', '1979-02-14', '');
