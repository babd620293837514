-- The tables and columns that DORMELIAWebProcess reads, in types that SQL Server and the stand-in both take.
CREATE TABLE apprequestregister (registerno varchar(10), dateregister datetime, registerstatus int);
CREATE TABLE potasks (taskid int, taskdoc varchar(50), usercode varchar(50), assignuser varchar(50), taskclose int);
CREATE TABLE potasksnotice (taskid int, usercode varchar(50));
CREATE TABLE messagelog (itemid int, taskid int, message varchar(4000));
CREATE TABLE messageread (messageid int, usercode varchar(50));
CREATE TABLE sysmenu (app varchar(20), active int);
CREATE TABLE accompcode (compcode varchar(20), glcommence datetime);
CREATE TABLE glcode (glcode varchar(20), deptcode varchar(20), app varchar(20), compcode varchar(20), debitacctno varchar(20), creditacctno varchar(20));
CREATE TABLE gltrnxmain (itemid int, source varchar(10), compcode varchar(20), acctno varchar(20), acctlink int, deptcode varchar(20), docno varchar(20),
  refno varchar(50), manualno varchar(50), partyname varchar(100), itemdscp varchar(200), amount decimal(18,2), balance decimal(18,2), dateacct datetime, datepost datetime);
CREATE TABLE stktrnxmain (itemid int, glcode varchar(20), deptcode varchar(20), compcode varchar(20), docno int, refno varchar(50), manualno varchar(50), itemdscp varchar(200),
  partyid varchar(20), amount decimal(18,2), balance decimal(18,2), drcr int, void int, gstvoid int, datetrnx datetime, dateacct datetime, datepost datetime, datevoid datetime);
CREATE TABLE redsatrnxmain (itemid int, glcode varchar(20), deptcode varchar(20), compcode varchar(20), docno int, refno varchar(50), manualno varchar(50), itemdscp varchar(200),
  partyid varchar(20), amount decimal(18,2), balance decimal(18,2), drcr int, void int, gstvoid int, datetrnx datetime, dateacct datetime, datepost datetime, datevoid datetime);
CREATE TABLE redpmtrnxmain (itemid int, glcode varchar(20), deptcode varchar(20), compcode varchar(20), docno int, refno varchar(50), manualno varchar(50), itemdscp varchar(200),
  partyid varchar(20), amount decimal(18,2), balance decimal(18,2), drcr int, void int, gstvoid int, datetrnx datetime, dateacct datetime, datepost datetime, datevoid datetime);
CREATE TABLE employee (itemid int, dateemploy datetime, dateterminate datetime);
CREATE TABLE hrlmleavetrnx (itemid int, staffid int, leavetype varchar(20), compcode varchar(20), datebegin datetime, dateend datetime, datevoid datetime);
CREATE TABLE hrlmeventleave (leavetype varchar(20), compcode varchar(20));
CREATE TABLE requestjournal (itemid int, register datetime);
CREATE TABLE redlotinfo (itemid int, deptcode varchar(20));
CREATE TABLE redpmbillagrm (lotno varchar(20), lotid int, agrmparty int, builtup decimal(18,2));
