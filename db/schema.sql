-- Schema of the accounting database the payment pages use (loaded by stubs/SqlServer into PostgreSQL).
-- Menus
create table sysMenu (PK_MnuNo varchar(20) primary key, mnuName varchar(50), mnuAlias varchar(50), mnuMode varchar(300));
-- Basic codes
create table basDep (depNo varchar(10) primary key, depName varchar(50), depBeginDate timestamp, depEndDate timestamp);
create table basAccKind (accKindCode varchar(10) primary key, accKindName varchar(50));
create table basBgtSource (bgsYear smallint, bgsCode varchar(10), bgsName varchar(50), primary key (bgsYear, bgsCode));
create table basBizName (bizYear smallint, bizNo varchar(10), bizName varchar(50), primary key (bizYear, bizNo));
create table codDepPlan (codYear smallint, codCodeVer smallint, depNo varchar(10), codPlanCode varchar(20), codPlanName varchar(100),
  codBeginDate timestamp, codEndDate timestamp, primary key (codYear, codCodeVer, depNo, codPlanCode));
create table codDepPlanOutlay (codYear smallint, codCodeVer smallint, depNo varchar(10), codPlanCode varchar(20),
  oulOutlayCode varchar(20), oulOutlayName varchar(100), primary key (codYear, codCodeVer, depNo, codPlanCode, oulOutlayCode));
-- Acts (M) and sub-acts (M1)
create table actMain (acmYear smallint, acmNo int, acmWordNum varchar(20), acmWordNumSubNo varchar(10), acmTopWordNum varchar(20),
  acmSourWordNum varchar(20), acmKidNum varchar(10), acmActKind varchar(2), acmMarkDate timestamp, acmMoney numeric(14,0),
  acmMemo varchar(200), acmBgtDepNo varchar(10), acmWorkDepNo varchar(10), acmBizNo varchar(10), acmEmpNo varchar(10),
  acmWorkUserNo varchar(20), acmTeaCode varchar(10), acmUnitPassFlag char(1), acmProdVisaKind char(1), acmProdKind char(1),
  acmEtcPayment char(1), acmProdLevelKind char(1), acmAutoPrePayFlag char(1), acmCateGrpFlag char(1), acmFinalFlag char(1),
  acmFinalDate timestamp, acmProdFac varchar(50), acmProdFac1 varchar(50), acmProdFac2 varchar(50), acmProdFac3 varchar(50),
  acmProdMoney numeric(14,0), acmProdMoney1 numeric(14,0), acmProdMoney2 numeric(14,0), acmProdMoney3 numeric(14,0),
  primary key (acmYear, acmNo));
create table actMain1 (acmYear smallint, acmNo int, acmNo1 smallint, acm1Money numeric(14,0), acm1Memo varchar(200),
  primary key (acmYear, acmNo, acmNo1));
-- Payments (PD) and their stages
create table actPay (acmYear smallint, acmNo int, acmNo1 smallint default 0, acpPayYear smallint, acpPayNo smallint,
  acpMarkDate timestamp, acpMoney numeric(14,0), acpMemo varchar(200), acpPayKind char(1), acpBgtDepNo varchar(10),
  acpTeamNo varchar(10), acpUserNo varchar(10), acpUserName varchar(20), acpDepNo varchar(10), acpAllowanceFlag char(1),
  acpEtcPayment char(1), acpAutoPrePayFlag char(1), acpPassFlag char(1), acpPassDate timestamp, acpPassMoney numeric(14,0),
  acpPayBat smallint, acpPassMemo varchar(200), acpPassUser varchar(30), acpUnitPassFlag char(1), acpUnitPassDate timestamp,
  acpUnitPassUser varchar(30), acpReadyFlag char(1), primary key (acmYear, acmNo, acpPayYear, acpPayNo));
create table actPayStage (acmYear smallint, acmNo int, acmNo1 smallint, acpPayYear smallint, acpPayNo smallint,
  apsStage smallint, apsFlag char(1), apsDate timestamp, apsUser varchar(30));
-- Visa (budget) lines of a payment
create table actVisa (acmYear smallint, acmNo int, acvNo smallint, acmNo1 smallint default 0, acpPayYear smallint, acpPayNo smallint,
  acvBgtDepNo varchar(10), acvAccKind varchar(10), acvBgtSource varchar(10), codCodeVer smallint, acvPlanCode varchar(20),
  acvOutlayCode varchar(20), acvMoney numeric(14,0), acvMemo varchar(200), acvBgtSourCnt smallint, acvPrePayFlag char(1),
  acvPassFlag char(1), acvPassDate timestamp, primary key (acmYear, acmNo, acvNo));
-- Procurement items and record of a payment
create table actPayDtlProd (acmYear smallint, acmNo int, acmNo1 smallint, acpPayYear smallint, acpPayNo smallint, apdItemNo smallint,
  apdName varchar(100), apdFac varchar(50), apdQty numeric(12,2), apdPrice numeric(14,2), apdMoney numeric(14,0),
  primary key (acmYear, acmNo, acpPayYear, acpPayNo, apdItemNo));
create table actPayProd (acmYear smallint, acmNo int, acmNo1 smallint, acpPayYear smallint, acpPayNo smallint,
  appFac varchar(50), appFac1 varchar(50), appFac2 varchar(50), appFac3 varchar(50), appMoney numeric(14,0),
  appMoney1 numeric(14,0), appMoney2 numeric(14,0), appMoney3 numeric(14,0), appQty numeric(12,2),
  appQuotFlag char(1), appQuotUser varchar(30), appQuotDate varchar(30), primary key (acmYear, acmNo, acpPayYear, acpPayNo));
-- Attachment items
create table attGroupItem (atkCode varchar(10), atiItemNo smallint, atiItemName varchar(100), atiMenuAlias varchar(50),
  primary key (atkCode, atiItemNo));
create table actPayAttItem (acmYear smallint, acmNo int, acmNo1 smallint, acpPayYear smallint, acpPayNo smallint,
  atkCode varchar(10), atiItemNo smallint, apaChecked char(1));
create table actPayAttPaidFrom (acmYear smallint, acmNo int, acmNo1 smallint, acpPayYear smallint, acpPayNo smallint,
  apfItemNo smallint, apfMemo varchar(200), apfMoney numeric(14,0));
-- Other systems' tables: petty cash payments, the accounting system's intake, budget and its adjustments
create table cashPay (acmYear smallint, acmNo int, acpPayYear smallint, acpPayNo smallint, cshNo varchar(20));
create table accVisaIntake (acmYear smallint, acmNo int, acmNo1 smallint, acpPayYear smallint, acpPayNo smallint, acvNo smallint,
  aviExchNo varchar(20), aviVoucherNo varchar(20), acvBgtDepNo varchar(10), acvAccKind varchar(10), acvBgtSource varchar(10),
  codCodeVer smallint, acvPlanCode varchar(20), acvOutlayCode varchar(20), acvMoney numeric(14,0), acvMemo varchar(200));
create table bgtBudget (bgtYear smallint, depNo varchar(10), codCodeVer smallint, codPlanCode varchar(20), oulOutlayCode varchar(20),
  bgsCode varchar(10), bgtMoney numeric(14,0), primary key (bgtYear, depNo, codCodeVer, codPlanCode, oulOutlayCode, bgsCode));
create table gbgtBudget (bgtYear smallint, depNo varchar(10), codCodeVer smallint, codPlanCode varchar(20), oulOutlayCode varchar(20),
  bgsCode varchar(10), acmYear smallint, acmNo int, acmNo1 smallint, gbgMoney numeric(14,0));
