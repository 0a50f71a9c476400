-- Page store (connection 0, WEBSITEDB) on PostgreSQL: the tables the engine's SQL uses, and the
-- SQL Server functions that SQL calls (DELETEFILES) which PostgreSQL lacks.
create table if not exists website (
  PageName varchar(200) primary key,
  Code text,
  Authorized_IPs varchar(500) default '*',
  Hash varchar(200)
);
create table if not exists images (
  id serial primary key,
  ImageName varchar(500),
  Hash varchar(200),
  FullPathImage varchar(1000)
);
create or replace function charindex(needle text, haystack text) returns integer
  language sql immutable as $$ select position(needle in haystack) $$;
-- SQL Server's STR: the number rounded, right-aligned in 10 characters.
create or replace function str(n numeric) returns text
  language sql immutable as $$ select lpad(round(n)::text, 10) $$;
drop operator if exists + (text, text);
create operator + (leftarg = text, rightarg = text, function = textcat);
