-- The suggestions module's schema for PostgreSQL, run through the SQL Server stand-in: one function
-- per stored procedure that SuggestionsDB calls, with the parameter names of its VB signature.

-- The host portal's own table of modules and tabs (not this module's), with a few modules.
create table modules (moduleid serial primary key, tabid integer not null, moduletitle text not null, friendlyname text not null);
insert into modules (tabid, moduletitle, friendlyname) values
  (1, 'Site suggestions', 'Suggestions'), (1, 'Links', 'Links'), (2, 'Forum suggestions', 'Suggestions');

create table suggestiontypes (suggestiontypeid serial primary key, moduleid integer not null, suggestiontype text not null);
create table suggestions (suggestionid serial primary key, moduleid integer not null,
  suggestiontypeid integer not null references suggestiontypes, username text, title text not null,
  description text, createddate timestamp not null default localtimestamp(0));
create view suggestionlist as
  select s.*, t.suggestiontype from suggestions s join suggestiontypes t using (suggestiontypeid);

create function addsuggestion(moduleid integer, suggestiontypeid integer, username text, title text, description text) returns void
  language sql as 'insert into suggestions (moduleid, suggestiontypeid, username, title, description) values ($1, $2, $3, $4, $5)';
create function updatesuggestion(suggestionid integer, suggestiontypeid integer, username text, title text, description text) returns void
  language sql as 'update suggestions set suggestiontypeid = $2, username = $3, title = $4, description = $5 where suggestionid = $1';
create function deletesuggestion(suggestionid integer) returns void
  language sql as 'delete from suggestions where suggestionid = $1';
create function getsuggestions(moduleid integer) returns setof suggestionlist
  language sql as 'select * from suggestionlist where moduleid = $1 order by suggestionid';
create function getsinglesuggestion(suggestionid integer, moduleid integer) returns setof suggestionlist
  language sql as 'select * from suggestionlist where suggestionid = $1 and moduleid = $2';

create function addsuggestiontype(moduleid integer, type text) returns table (suggestiontypeid integer)
  language sql as 'insert into suggestiontypes (moduleid, suggestiontype) values ($1, $2) returning suggestiontypeid';
create function updatesuggestiontype(suggestiontypeid integer, moduleid integer, suggestiontype text) returns void
  language sql as 'update suggestiontypes set suggestiontype = $3 where suggestiontypeid = $1 and moduleid = $2';
create function deletesuggestiontype(suggestiontypeid integer, moduleid integer) returns void
  language sql as 'delete from suggestiontypes where suggestiontypeid = $1 and moduleid = $2';
create function getsuggestiontypes(moduleid integer) returns setof suggestiontypes
  language sql as 'select * from suggestiontypes where moduleid = $1 order by suggestiontypeid';

create function getsuggestionmodulesalltabs() returns setof modules
  language sql as 'select * from modules where friendlyname = ''Suggestions'' order by moduleid';
create function getsuggestionmodulesthistab(tabid integer) returns setof modules
  language sql as 'select * from modules where friendlyname = ''Suggestions'' and tabid = $1 order by moduleid';
