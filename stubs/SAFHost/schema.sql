-- Stand-in for the host application's database (Microsoft SQL Server, not to be had): the tables
-- and columns that the export reads, on SQLite. Dates are text in the form SQLDate writes
-- (yyyy-MM-dd); amounts are numeric.
create table frrole (id integer primary key, code text);
create table frcompanytype (id integer primary key, code text);
create table grcompany (id integer primary key, regno text);
create table safoption (userid integer, section text, name text, value text);
create table frtaxonomy (id integer primary key, name text, tagname text, code text, datatype text,
  substitutiongroup text, periodtype text, isabstract integer default 0);
create table frtaxonomyperiod (id integer primary key, code text, begindate text, enddate text,
  isinstant integer, safindex text);
create table frtaxonomytype (id integer primary key, idfrtaxonomy integer, idelement integer);
create table frtaxonomysubst (id integer primary key, idfrtaxonomy integer, iddimension integer,
  idelement integer);
create table frdescription (id integer primary key, code text, idfrrole integer,
  idfrtaxonomyperiod integer, inverted integer default 0, emptymode text default '',
  include integer default 1, sortno integer);
  create table frdescriptionrow (id integer primary key, idfrdescription integer, idfrtaxonomy
  integer,
  iddimension integer, idhypercube integer, idfrtaxonomyperiod integer, idallocation integer,
  sortno integer);
  create table frdescriptioncol (id integer primary key, idfrdescription integer, idfrtaxonomy
  integer,
  idfrtaxonomyperiod integer, iddimension integer, idhypercube integer);
create table frdescriptionperiod (id integer primary key, idfrdescription integer,
  idfrtaxonomyperiod integer);
create table fpreport (id integer primary key, idfrdescription integer, reportyear integer,
  endperiod text, iscertified integer default 0);
create table fpreportrow (id integer primary key, idfpreport integer, idfrtaxonomy integer,
  idfrtaxonomyperiod integer, colmemo text, extrasnums text,
  col1name text, col1value numeric, col2name text, col2value numeric, col3name text, col3value
  numeric, col4name text, col4value numeric, col5name text, col5value numeric, col6name text,
  col6value numeric, col7name text, col7value numeric, col8name text, col8value numeric, col9name
  text, col9value numeric, col10name text, col10value numeric, col11name text, col11value
  numeric);
create table fqdesccustomrow (id integer primary key, hypercubename text,
  col1text text, col2text text, col3text text, col4text text, col5text text, col6text text,
  col7text text, col8text text, col9text text, col10text text, col11text text);
create table fpreportcustomrow (id integer primary key, idfpreportrow integer,
  idfqdesccustomrow integer, extrasnums text,
  col1name text, col1value numeric, idfrtaxonomytype1 integer, col2name text, col2value numeric,
  idfrtaxonomytype2 integer, col3name text, col3value numeric, idfrtaxonomytype3 integer, col4name
  text, col4value numeric, idfrtaxonomytype4 integer, col5name text, col5value numeric,
  idfrtaxonomytype5 integer, col6name text, col6value numeric, idfrtaxonomytype6 integer, col7name
  text, col7value numeric, idfrtaxonomytype7 integer, col8name text, col8value numeric,
  idfrtaxonomytype8 integer, col9name text, col9value numeric, idfrtaxonomytype9 integer,
  col10name text, col10value numeric, idfrtaxonomytype10 integer, col11name text, col11value
  numeric, idfrtaxonomytype11 integer);
