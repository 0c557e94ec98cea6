-- The point-of-sale tables the reports read, with the columns their queries name.
CREATE TABLE stocks (code int);
CREATE TABLE cash (code int, name varchar(100), stcode int, salary1 decimal(18,3), copen decimal(18,3));
CREATE TABLE worker (work_code int, work_name varchar(100));
CREATE TABLE shift (scode int, stcode int, cash_no int, man_ int, s_date datetime, e_date datetime);
CREATE TABLE users (code int, pass varchar(100), coded int);
CREATE TABLE sales (stcode int, ptype int, date datetime, time_ datetime, ctype int, vcode int, stype int, safe int,
    ptot decimal(18,3), disboun decimal(18,3), delv_v decimal(18,3));
CREATE TABLE cont_pay (stcode int, cash_n int, date datetime, time_ datetime, val decimal(18,3));
CREATE TABLE btran (stcode int, cash_n int, date datetime, time_ datetime, type int, type1 int, quan decimal(18,3));
CREATE TABLE cach_t (cfr int, cash_nf int, cto int, cash_nt int, cdate datetime, time_ datetime, caml decimal(18,3));
CREATE TABLE in_out (stcode int, cash_n int, date datetime, time_ datetime, type1 int, aml decimal(18,3));
CREATE TABLE dailyexp (stcode int, cash_n int, expdate datetime, time_ datetime, typ int, value decimal(18,3));
CREATE TABLE mor_les (stcode int, ptype int, date datetime, time_ datetime, aml decimal(18,3));
CREATE TABLE vencuspay (stcode int, cash_n int, date datetime, time_ datetime, type int, ptype int, quan decimal(18,3));
CREATE TABLE boun (stcode int, cash int, b_date datetime, time_ datetime, b_val decimal(18,3), prvb int,
    cancel int, can_date datetime, can_time_ datetime);
