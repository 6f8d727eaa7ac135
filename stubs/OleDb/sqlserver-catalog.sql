-- Stand-in for SQL Server's system catalog on PostgreSQL, for the OleDb stand-in beside this file:
-- the compatibility views sysobjects, syscolumns, systypes, sysusers, syscomments, sysreferences,
-- sp_helptext and the OLE DB schema rowsets, all computed from PostgreSQL's own catalog, with
-- SQL Server's type names. Loaded into schema "sys" of template1 (see postgres.sh), so every new
-- database has it. PostgreSQL domains stand for SQL Server's user-defined types.
create schema if not exists sys;
grant usage on schema sys to public;
-- A run replaces every view and function of an earlier one; recorded creation dates stay.
do $$ declare o record; begin
  for o in select 'view' as kind, 'sys.' || quote_ident(relname) as name from pg_class where relnamespace = 'sys'::regnamespace and relkind = 'v'
           union all select 'function', oid::regprocedure::text from pg_proc where pronamespace = 'sys'::regnamespace loop
    execute 'drop ' || o.kind || ' if exists ' || o.name || ' cascade';
  end loop;
end $$;

-- Objects of these schemas are the database's own.
create or replace function sys.is_user(ns oid) returns boolean language sql stable as $$
  select nspname not in ('pg_catalog', 'information_schema', 'sys') and nspname not like 'pg\_%'
  from pg_namespace where oid = ns $$;

-- SQL Server's built-in types and the PostgreSQL types that stand for them: SQL Server's type id,
-- the OLE DB type code, precision and scale of fixed types, and the type that best matches its code.
-- A type with none stands as sql_variant.
create or replace view sys.typemap(pgtype, name, xtype, data_type, prec, scale, best_match) as values
  ('int4'::name, 'int'::text, 56, 3, 10, null::int, true), ('int2', 'smallint', 52, 2, 5, null, true),
  ('int8', 'bigint', 127, 20, 19, null, true), ('bool', 'bit', 104, 11, null, null, true),
  ('varchar', 'varchar', 167, 129, null, null, true), ('bpchar', 'char', 175, 129, null, null, false),
  ('text', 'text', 35, 129, null, null, false), ('timestamp', 'datetime', 61, 135, 23, 3, true),
  ('timestamptz', 'datetimeoffset', 43, 146, 34, 7, true), ('date', 'date', 40, 133, 10, null, true),
  ('time', 'time', 41, 145, 16, 7, true), ('money', 'money', 60, 6, 19, 4, true),
  ('numeric', 'decimal', 106, 131, 18, 0, true), ('float8', 'float', 62, 5, 15, null, true),
  ('float4', 'real', 59, 4, 7, null, true), ('uuid', 'uniqueidentifier', 36, 72, null, null, true),
  ('bytea', 'varbinary', 165, 128, null, null, true), ('xml', 'xml', 241, 141, null, null, true),
  (null, 'sql_variant', 98, 12, null, null, true);

-- The SQL Server type of a PostgreSQL type and type modifier (a domain is a user type over its base).
create or replace function sys.sqltype(typid oid, typmod int, out xtype int, out xusertype int, out name text,
    out data_type int, out length int, out char_length int, out prec int, out scale int)
language plpgsql stable as $$
declare
  base oid := typid; base_of oid; base_mod int; t record; m record;
begin
  loop
    select typbasetype, typtypmod into base_of, base_mod from pg_type where oid = base;
    exit when base_of = 0;
    base := base_of;
    if typmod < 0 then typmod := base_mod; end if;
  end loop;
  select typname, typlen, typcategory into t from pg_type where oid = base and typnamespace = 'pg_catalog'::regnamespace;
  select * into m from sys.typemap where pgtype = t.typname;
  if not found then select * into m from sys.typemap where pgtype is null; end if;
  xtype := m.xtype;
  xusertype := case when base = typid then m.xtype else typid::int end;
  name := m.name;
  data_type := m.data_type;
  char_length := case when t.typcategory = 'S' then case when typmod >= 4 then typmod - 4 else 2147483647 end end;
  length := case when t.typlen > 0 then t.typlen when typmod >= 4 and t.typcategory = 'S' then typmod - 4 else -1 end;
  prec := case when t.typname = 'numeric' and typmod >= 4 then ((typmod - 4) >> 16) & 65535 else m.prec end;
  scale := case when t.typname = 'numeric' and typmod >= 4 then (typmod - 4) & 65535 else m.scale end;
end $$;

-- SQL Server keeps each object's creation date; PostgreSQL does not, so an event trigger records it.
create table if not exists sys.crdates (objid oid primary key, crdate timestamp not null default localtimestamp(3));
grant select on sys.crdates to public;
create or replace function sys.record_crdate() returns event_trigger language plpgsql security definer
set search_path = pg_catalog, sys as $$
begin
  insert into sys.crdates(objid) select objid from pg_event_trigger_ddl_commands()
  where command_tag in ('CREATE TABLE', 'CREATE TABLE AS', 'SELECT INTO', 'CREATE VIEW', 'CREATE MATERIALIZED VIEW',
                        'CREATE FUNCTION', 'CREATE PROCEDURE')
  on conflict (objid) do nothing;
end $$;
create event trigger sys_record_crdate on ddl_command_end execute function sys.record_crdate();

create or replace view sys.sysusers as
  select oid::int as uid, nspname::text as name from pg_namespace;

-- Tables (U), views (V), procedures (P), scalar functions (FN), table functions (TF), triggers (TR).
create or replace view sys.sysobjects as
  select c.oid::int as id, c.relname::text as name, x.xtype, x.xtype as type, c.relnamespace::int as uid,
         d.crdate, 0 as category
  from pg_class c
  cross join lateral (select case when c.relkind in ('r', 'p') then 'U' else 'V' end as xtype) x
  left join sys.crdates d on d.objid = c.oid
  where c.relkind in ('r', 'p', 'v', 'm') and sys.is_user(c.relnamespace)
  union all
  select p.oid::int, p.proname::text, x.xtype, x.xtype, p.pronamespace::int, d.crdate, 0
  from pg_proc p
  cross join lateral (select case when p.prokind = 'p' then 'P'
                                  when p.prorettype in ('trigger'::regtype, 'event_trigger'::regtype) then 'TR'
                                  when p.proretset or 't' = any(p.proargmodes) or 'o' = any(p.proargmodes)
                                    or 'b' = any(p.proargmodes) then 'TF'
                                  else 'FN' end as xtype) x
  left join sys.crdates d on d.objid = p.oid
  where p.prokind in ('f', 'p') and sys.is_user(p.pronamespace);

-- The arguments of routines: mode i(n), o(ut), b (inout), v(ariadic), t (a returned table's column).
create or replace view sys.routine_args as
  select p.oid as id, p.prokind, coalesce(nullif(p.proargnames[a.n], ''), '$' || a.n) as argname, a.n::int as pos,
         a.typid, coalesce(p.proargmodes[a.n], 'i') as mode
  from pg_proc p
  cross join lateral unnest(coalesce(p.proallargtypes, p.proargtypes::oid[])) with ordinality a(typid, n)
  where p.prokind in ('f', 'p') and sys.is_user(p.pronamespace);

-- Columns of tables and views; parameters of routines (named @..., number 1); the columns a
-- function returns (number 0), a scalar function's return value being the one without a name.
-- Status bit 128 marks an identity column.
create or replace view sys.syscolumns as
  select c.oid::int as id, a.attname::text as name, a.attnum::int as colid, a.attnum::int as colorder,
         t.xtype, t.xusertype, t.length,
         case when pg_get_serial_sequence(c.oid::regclass::text, a.attname) is not null then 128 else 0 end as status,
         (not a.attnotnull)::int as isnullable, 0 as number
  from pg_class c
  join pg_attribute a on a.attrelid = c.oid and a.attnum > 0 and not a.attisdropped
  cross join lateral sys.sqltype(a.atttypid, a.atttypmod) t
  where c.relkind in ('r', 'p', 'v', 'm') and sys.is_user(c.relnamespace)
  union all
  select r.id::int, '@' || r.argname, r.pos, r.pos, t.xtype, t.xusertype, t.length, 0, 1, 1
  from sys.routine_args r cross join lateral sys.sqltype(r.typid, -1) t
  where r.prokind = 'p' or r.mode in ('i', 'b', 'v')
  union all
  select r.id::int, r.argname, r.pos, r.pos, t.xtype, t.xusertype, t.length, 0, 1, 0
  from sys.routine_args r cross join lateral sys.sqltype(r.typid, -1) t
  where r.prokind = 'f' and r.mode in ('o', 'b', 't')
  union all
  select p.oid::int, '', 0, 0, t.xtype, t.xusertype, t.length, 0, 1, 0
  from pg_proc p cross join lateral sys.sqltype(p.prorettype, -1) t
  where p.oid in (select id from sys.sysobjects where xtype = 'FN');

create or replace view sys.systypes as
  select name, xtype, xtype as xusertype from sys.typemap
  union all
  select t.typname::text, s.xtype, s.xusertype
  from pg_type t cross join lateral sys.sqltype(t.oid, -1) s
  where t.typtype = 'd' and sys.is_user(t.typnamespace);

-- The text that created each view, procedure and function, whole in one row (colid 1).
create or replace view sys.syscomments as
  select o.id, 1::smallint as colid, case when o.xtype = 'V' then 'CREATE VIEW ' || quote_ident(o.name) || E' AS\n' || pg_get_viewdef(o.id::oid, true)
                    else pg_get_functiondef(o.id::oid) end as text
  from sys.sysobjects o where o.xtype in ('V', 'P', 'FN', 'TF');

-- Foreign keys by their first column pair: fkeyid references rkeyid.
create or replace view sys.sysreferences as
  select oid::int as constid, conrelid::int as fkeyid, confrelid::int as rkeyid,
         conkey[1]::int as fkey1, confkey[1]::int as rkey1
  from pg_constraint where contype = 'f' and sys.is_user(connamespace);

-- The definition of a view, procedure or function, one row a line; a name without its schema is
-- looked up in the default schema.
create or replace function sys.sp_helptext(objname text) returns table("Text" text) language plpgsql stable as $$
begin
  return query select l.line[1] from sys.syscomments c join sys.sysobjects o on o.id = c.id
    join sys.sysusers u on u.uid = o.uid,
    regexp_matches(c.text, E'[^\\n]*\\n|[^\\n]+$', 'g') with ordinality l(line, n)
    where objname in (u.name || '.' || o.name, case when u.name = current_schema() then o.name end) order by l.n;
  if not found then
    raise exception 'The object ''%'' does not exist in database ''%''.', objname, current_database();
  end if;
end $$;

-- OLE DB schema rowsets; r holds the restrictions in the rowset's order, null for any.
create or replace function sys.sp_tables_rowset(r text[]) returns table("TABLE_CATALOG" text, "TABLE_SCHEMA" text,
    "TABLE_NAME" text, "TABLE_TYPE" text, "TABLE_GUID" uuid, "DESCRIPTION" text, "TABLE_PROPID" bigint,
    "DATE_CREATED" timestamp) language sql stable as $$
  select * from (
    select current_database()::text as "TABLE_CATALOG", n.nspname::text as "TABLE_SCHEMA", c.relname::text as "TABLE_NAME",
           case when c.relkind in ('r', 'p') then 'TABLE' else 'VIEW' end as "TABLE_TYPE", null::uuid as "TABLE_GUID",
           obj_description(c.oid, 'pg_class') as "DESCRIPTION", null::bigint as "TABLE_PROPID", d.crdate as "DATE_CREATED"
    from pg_class c join pg_namespace n on n.oid = c.relnamespace left join sys.crdates d on d.objid = c.oid
    where c.relkind in ('r', 'p', 'v', 'm') and sys.is_user(c.relnamespace)) t
  where coalesce(r[1], "TABLE_CATALOG") = "TABLE_CATALOG" and coalesce(r[2], "TABLE_SCHEMA") = "TABLE_SCHEMA"
    and coalesce(r[3], "TABLE_NAME") = "TABLE_NAME" and coalesce(r[4], "TABLE_TYPE") = "TABLE_TYPE"
  order by 4, 1, 2, 3 $$;

create or replace function sys.sp_columns_rowset(r text[]) returns table("TABLE_CATALOG" text, "TABLE_SCHEMA" text,
    "TABLE_NAME" text, "COLUMN_NAME" text, "ORDINAL_POSITION" bigint, "COLUMN_DEFAULT" text, "IS_NULLABLE" boolean,
    "DATA_TYPE" int, "CHARACTER_MAXIMUM_LENGTH" bigint, "NUMERIC_PRECISION" int, "NUMERIC_SCALE" smallint,
    "DESCRIPTION" text) language sql stable as $$
  select * from (
    select current_database()::text as "TABLE_CATALOG", n.nspname::text as "TABLE_SCHEMA", c.relname::text as "TABLE_NAME",
           a.attname::text as "COLUMN_NAME", a.attnum::bigint as "ORDINAL_POSITION",
           pg_get_expr(ad.adbin, ad.adrelid) as "COLUMN_DEFAULT", not a.attnotnull as "IS_NULLABLE",
           t.data_type as "DATA_TYPE", t.char_length::bigint as "CHARACTER_MAXIMUM_LENGTH", t.prec as "NUMERIC_PRECISION",
           t.scale::smallint as "NUMERIC_SCALE", col_description(c.oid, a.attnum) as "DESCRIPTION"
    from pg_class c join pg_namespace n on n.oid = c.relnamespace
    join pg_attribute a on a.attrelid = c.oid and a.attnum > 0 and not a.attisdropped
    left join pg_attrdef ad on ad.adrelid = c.oid and ad.adnum = a.attnum
    cross join lateral sys.sqltype(a.atttypid, a.atttypmod) t
    where c.relkind in ('r', 'p', 'v', 'm') and sys.is_user(c.relnamespace)) t
  where coalesce(r[1], "TABLE_CATALOG") = "TABLE_CATALOG" and coalesce(r[2], "TABLE_SCHEMA") = "TABLE_SCHEMA"
    and coalesce(r[3], "TABLE_NAME") = "TABLE_NAME" and coalesce(r[4], "COLUMN_NAME") = "COLUMN_NAME"
  order by 1, 2, 3, 5 $$;

create or replace function sys.sp_primary_keys_rowset(r text[]) returns table("TABLE_CATALOG" text,
    "TABLE_SCHEMA" text, "TABLE_NAME" text, "COLUMN_NAME" text, "ORDINAL" bigint, "PK_NAME" text)
language sql stable as $$
  select * from (
    select current_database()::text as "TABLE_CATALOG", n.nspname::text as "TABLE_SCHEMA", c.relname::text as "TABLE_NAME",
           a.attname::text as "COLUMN_NAME", k.n as "ORDINAL", k.conname::text as "PK_NAME"
    from (select con.conrelid, con.conname, u.attnum, u.n from pg_constraint con,
          unnest(con.conkey) with ordinality u(attnum, n) where con.contype = 'p') k
    join pg_class c on c.oid = k.conrelid join pg_namespace n on n.oid = c.relnamespace
    join pg_attribute a on a.attrelid = k.conrelid and a.attnum = k.attnum
    where sys.is_user(c.relnamespace)) t
  where coalesce(r[1], "TABLE_CATALOG") = "TABLE_CATALOG" and coalesce(r[2], "TABLE_SCHEMA") = "TABLE_SCHEMA"
    and coalesce(r[3], "TABLE_NAME") = "TABLE_NAME"
  order by 2, 3, 5 $$;

create or replace function sys.sp_foreign_keys_rowset(r text[]) returns table("PK_TABLE_CATALOG" text,
    "PK_TABLE_SCHEMA" text, "PK_TABLE_NAME" text, "PK_COLUMN_NAME" text, "FK_TABLE_CATALOG" text,
    "FK_TABLE_SCHEMA" text, "FK_TABLE_NAME" text, "FK_COLUMN_NAME" text, "ORDINAL" bigint, "FK_NAME" text)
language sql stable as $$
  select * from (
    select current_database()::text as "PK_TABLE_CATALOG", pn.nspname::text as "PK_TABLE_SCHEMA",
           pc.relname::text as "PK_TABLE_NAME", pa.attname::text as "PK_COLUMN_NAME",
           current_database()::text as "FK_TABLE_CATALOG", fn.nspname::text as "FK_TABLE_SCHEMA",
           fc.relname::text as "FK_TABLE_NAME", fa.attname::text as "FK_COLUMN_NAME", k.n as "ORDINAL",
           k.conname::text as "FK_NAME"
    from (select con.conrelid, con.confrelid, con.conname, u.fk, u.pk, u.n from pg_constraint con,
          unnest(con.conkey, con.confkey) with ordinality u(fk, pk, n) where con.contype = 'f') k
    join pg_class fc on fc.oid = k.conrelid join pg_namespace fn on fn.oid = fc.relnamespace
    join pg_attribute fa on fa.attrelid = k.conrelid and fa.attnum = k.fk
    join pg_class pc on pc.oid = k.confrelid join pg_namespace pn on pn.oid = pc.relnamespace
    join pg_attribute pa on pa.attrelid = k.confrelid and pa.attnum = k.pk
    where sys.is_user(fc.relnamespace)) t
  where coalesce(r[1], "PK_TABLE_CATALOG") = "PK_TABLE_CATALOG" and coalesce(r[2], "PK_TABLE_SCHEMA") = "PK_TABLE_SCHEMA"
    and coalesce(r[3], "PK_TABLE_NAME") = "PK_TABLE_NAME" and coalesce(r[4], "FK_TABLE_CATALOG") = "FK_TABLE_CATALOG"
    and coalesce(r[5], "FK_TABLE_SCHEMA") = "FK_TABLE_SCHEMA" and coalesce(r[6], "FK_TABLE_NAME") = "FK_TABLE_NAME"
  order by 6, 7, 10, 9 $$;

create or replace function sys.sp_provider_types_rowset(r text[]) returns table("TYPE_NAME" text, "DATA_TYPE" int,
    "BEST_MATCH" boolean) language sql stable as $$
  select name, data_type, best_match from sys.typemap
  where coalesce(r[1]::int, data_type) = data_type and coalesce(r[2]::boolean, best_match) = best_match
  order by 2 $$;

-- A procedure is named "name;1", as SQL Server numbers procedures of one name.
create or replace function sys.sp_procedure_params_rowset(r text[]) returns table("PROCEDURE_CATALOG" text,
    "PROCEDURE_SCHEMA" text, "PROCEDURE_NAME" text, "PARAMETER_NAME" text, "ORDINAL_POSITION" int,
    "PARAMETER_TYPE" int, "IS_NULLABLE" boolean, "DATA_TYPE" int, "CHARACTER_MAXIMUM_LENGTH" bigint,
    "NUMERIC_PRECISION" int, "NUMERIC_SCALE" smallint, "TYPE_NAME" text) language sql stable as $$
  select * from (
    select current_database()::text as "PROCEDURE_CATALOG", n.nspname::text as "PROCEDURE_SCHEMA",
           p.proname || ';1' as "PROCEDURE_NAME", '@' || a.argname as "PARAMETER_NAME", a.pos as "ORDINAL_POSITION",
           case a.mode when 'b' then 2 when 'o' then 3 else 1 end as "PARAMETER_TYPE", true as "IS_NULLABLE",
           t.data_type as "DATA_TYPE", t.char_length::bigint as "CHARACTER_MAXIMUM_LENGTH", t.prec as "NUMERIC_PRECISION",
           t.scale::smallint as "NUMERIC_SCALE", t.name as "TYPE_NAME"
    from sys.routine_args a join pg_proc p on p.oid = a.id join pg_namespace n on n.oid = p.pronamespace
    cross join lateral sys.sqltype(a.typid, -1) t
    where a.mode <> 't') t
  where coalesce(r[1], "PROCEDURE_CATALOG") = "PROCEDURE_CATALOG" and coalesce(r[2], "PROCEDURE_SCHEMA") = "PROCEDURE_SCHEMA"
    and coalesce(r[3], "PROCEDURE_NAME") = "PROCEDURE_NAME" and coalesce(r[4], "PARAMETER_NAME") = "PARAMETER_NAME"
  order by 2, 3, 5 $$;

-- Objects made before this script ran are dated by it.
insert into sys.crdates(objid)
  select id::oid from sys.sysobjects on conflict (objid) do nothing;
grant select on all tables in schema sys to public;
