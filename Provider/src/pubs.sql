create table authors (au_id varchar(11), au_lname varchar(40), au_fname varchar(20), phone char(12),
  address varchar(40), city varchar(20), state char(2), zip char(5), contract bit);
create table titleauthor (au_id varchar(11), title_id varchar(6), au_ord tinyint, royaltyper int);
create table jobs (job_id smallint, job_desc varchar(50), min_lvl tinyint, max_lvl tinyint);
create table obsoletejobs (job_id smallint, job_desc varchar(50), min_lvl tinyint, max_lvl tinyint);
