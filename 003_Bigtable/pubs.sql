-- The pubs database's bigtable, which RowCounter counts.
create table bigtable (id serial primary key, name text);
