-- Application data (connection 01, APPDB) on MariaDB, for the example screens and reports.
create table if not exists cities (
  name varchar(100) primary key
);
create table if not exists customers (
  id int auto_increment primary key,
  rowid varchar(30),
  name varchar(100),
  city varchar(100),
  category varchar(20),
  branch varchar(100),
  referrer varchar(100),
  partner varchar(100),
  birthdate date,
  notes text
);
insert ignore into cities (name) values ('Lima'), ('Quito'), ('Bogota');
insert ignore into customers (id, name, city, category, branch, birthdate, notes) values
  (1, 'Ann Lee', 'Lima', 'Gold', 'Quito', '1990-05-01', 'First customer'),
  (2, 'Bob Stone', 'Quito', 'Silver', 'Lima', '1985-11-23', ''),
  (3, 'Carla Ruiz', 'Lima', 'Bronze', 'Lima', '1979-02-14', '');
