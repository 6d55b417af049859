-- Seed data: year 115 (2026).
insert into sysMenu values ('M01', '動支付款', 'ProdPay', 'mod=1&AcmKidNum=P1'),
 ('M02', '付款會計審核', 'ProdPayAcc', 'mod=2&AcmKidNum=P1'),
 ('M03', '付款秘書室核章', 'ProdPaySec', 'mod=3&AcmKidNum=P1'),
 ('M05', '付款單位審核', 'ProdPayUnit', 'mod=5&AcmKidNum=P1');
insert into basDep values ('D01', '總務處', '2000-01-01', null), ('D02', '會計室', '2000-01-01', null),
 ('D03', '資訊中心', '2000-01-01', null), ('D09', '已裁撤課', '2000-01-01', '2020-12-31');
insert into basAccKind values ('1', '經常門'), ('2', '資本門');
insert into basBgtSource values (115, '1', '公務預算'), (115, '2', '基金');
insert into basBizName values (115, 'B1', '行政業務'), (115, 'B2', '資訊業務');
insert into codDepPlan values (115, 1, 'D01', 'P01', '一般行政', '2026-01-01', '2026-12-31'),
 (115, 1, 'D01', 'P02', '庶務管理', '2026-01-01', '2026-12-31'),
 (115, 1, 'D03', 'P31', '資訊維運', '2026-01-01', '2026-12-31'),
 (115, 1, 'D01', 'P09', '舊計畫', '2020-01-01', '2020-12-31');
insert into codDepPlanOutlay values (115, 1, 'D01', 'P01', '01', '業務費'), (115, 1, 'D01', 'P01', '02', '設備費'),
 (115, 1, 'D01', 'P02', '03', '維護費'), (115, 1, 'D03', 'P31', '31', '軟體費');
insert into actMain (acmYear, acmNo, acmWordNum, acmKidNum, acmMarkDate, acmMoney, acmMemo, acmBgtDepNo, acmWorkDepNo, acmBizNo,
  acmEmpNo, acmWorkUserNo, acmTeaCode, acmUnitPassFlag, acmProdVisaKind, acmProdKind, acmEtcPayment, acmProdLevelKind,
  acmAutoPrePayFlag, acmCateGrpFlag, acmFinalFlag) values
 (115, 1, '1150001', 'P1', '2026-12-01', 100000, '購置辦公桌椅', 'D01', 'D01', 'B1', 'U01', '王小明', 'T1', '1', '0', '1', '0', '0', '0', '1', '0'),
 (115, 2, '1150002', 'P1', '2026-12-02', 50000, '影印機租賃', 'D01', 'D01', 'B1', 'U01', '王小明', 'T1', '0', '0', '0', '0', '0', '0', '0', '0'),
 (115, 3, '1150003', 'P1', '2026-11-10', 80000, '文具採購', 'D01', 'D01', 'B1', 'U01', '王小明', 'T1', '1', '0', '0', '0', '0', '0', '0', '0'),
 (115, 4, '1150004', 'P1', '2026-12-03', 20000, '會計軟體授權', 'D02', 'D02', 'B1', 'U02', '李大華', 'T2', '1', '0', '0', '0', '0', '0', '0', '0'),
 (115, 5, '1150005', 'P1', '2026-12-04', 30000, '清潔用品', 'D01', 'D01', 'B1', 'U01', '王小明', 'T1', '1', '0', '0', '0', '0', '0', '0', '0'),
 (115, 6, '1150006', 'P1', '2026-12-05', 12000, '茶水費', 'D01', 'D01', 'B1', 'U01', '王小明', 'T1', '0', '0', '0', '0', '0', '0', '0', '0'),
 (115, 7, '1150007', 'P1', '2026-12-06', 45000, '電腦維修', 'D01', 'D01', 'B1', 'U01', '王小明', 'T1', '1', '0', '0', '0', '0', '0', '1', '0'),
 (115, 8, '1150008', 'P1', '2026-12-07', 9000, '郵資', 'D01', 'D01', 'B1', 'U01', '王小明', 'T1', '0', '0', '0', '0', '0', '0', '0', '0'),
 (115, 9, '1150009', 'P1', '2026-03-07', 15000, '春季盆栽', 'D01', 'D01', 'B1', 'U01', '王小明', 'T1', '1', '0', '0', '0', '0', '0', '0', '0');
insert into actMain1 values (115, 3, 1, 50000, '文具第一批'), (115, 3, 2, 30000, '文具第二批');
insert into actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpMarkDate, acpMoney, acpMemo, acpPayKind, acpBgtDepNo,
  acpUserNo, acpUserName, acpDepNo, acpPassFlag, acpUnitPassFlag, acpUnitPassDate, acpUnitPassUser, acpReadyFlag) values
 (115, 1, 0, 115, 1, '2026-12-08', 30000, '桌椅第一期', '0', 'D01', 'U01', '王小明', 'D01', '0', '1', '2026-12-08', '陳主任', '0'),
 (115, 3, 1, 115, 1, '2026-11-20', 20000, '文具第一批付款', '0', 'D01', 'U01', '王小明', 'D01', '1', '1', '2026-11-20', '陳主任', '1'),
 (115, 5, 0, 115, 1, '2026-12-09', 10000, '清潔用品付款', '0', 'D01', 'U01', '王小明', 'D01', '0', '0', null, null, '0');
update actPay set acpPassDate = '2026-11-21', acpPassMoney = 20000, acpPassUser = '林會計' where acmNo = 3;
insert into actVisa (acmYear, acmNo, acvNo, acmNo1, acpPayYear, acpPayNo, acvBgtDepNo, acvAccKind, acvBgtSource, codCodeVer,
  acvPlanCode, acvOutlayCode, acvMoney, acvMemo, acvBgtSourCnt, acvPrePayFlag, acvPassFlag) values
 (115, 1, 1, 0, 115, 1, 'D01', '1', '1', 1, 'P01', '01', 20000, '桌子', 2, '0', '0'),
 (115, 1, 2, 0, 115, 1, 'D01', '2', '1', 1, 'P01', '02', 10000, '椅子', 0, '0', '0'),
 (115, 3, 1, 1, 115, 1, 'D01', '1', '1', 1, 'P02', '03', 20000, '文具', 1, '0', '1'),
 (115, 5, 1, 0, 115, 1, 'D01', '1', '1', 1, 'P01', '01', 10000, '清潔劑', 0, '0', '0');
insert into actPayDtlProd values (115, 1, 0, 115, 1, 1, '辦公桌', '大同家具行', 10, 2000, 20000),
 (115, 1, 0, 115, 1, 2, '辦公椅', '大同家具行', 10, 1000, 10000);
insert into actPayProd (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, appFac, appMoney, appQty, appQuotFlag, appQuotUser, appQuotDate)
 values (115, 1, 0, 115, 1, '大同家具行', 30000, 10, '1', '張秘書', '2026/12/08 10:00:00');
insert into attGroupItem values ('A1', 1, '發票', 'ProdPay'), ('A1', 2, '驗收紀錄', 'ProdPay'), ('A1', 3, '黏貼憑證', 'ProdPay');
insert into actPayAttItem values (115, 1, 0, 115, 1, 'A1', 1, '1'), (115, 1, 0, 115, 1, 'A1', 3, '1');
insert into bgtBudget values (115, 'D01', 1, 'P01', '01', '1', 500000), (115, 'D01', 1, 'P01', '02', '1', 300000),
 (115, 'D01', 1, 'P02', '03', '1', 100000), (115, 'D03', 1, 'P31', '31', '1', 200000);
-- Acts set aside for the approval, transfer and budget-surplus tests.
insert into actMain (acmYear, acmNo, acmWordNum, acmKidNum, acmMarkDate, acmMoney, acmMemo, acmBgtDepNo, acmWorkDepNo, acmBizNo,
  acmEmpNo, acmWorkUserNo, acmTeaCode, acmUnitPassFlag, acmCateGrpFlag, acmFinalFlag) values
 (115, 10, '1150010', 'P1', '2026-12-10', 60000, '網路設備採購', 'D01', 'D01', 'B1', 'U01', '王小明', 'T1', '1', '1', '0'),
 (115, 11, '1150011', 'P1', '2026-12-11', 40000, '會議場地', 'D01', 'D01', 'B1', 'U01', '王小明', 'T1', '1', '0', '0'),
 (115, 12, '1150012', 'P1', '2026-12-12', 30000, '講師鐘點費', 'D01', 'D01', 'B1', 'U01', '王小明', 'T1', '1', '0', '0'),
 (115, 13, '1150013', 'P1', '2026-12-13', 25000, '書報費', 'D01', 'D01', 'B1', 'U01', '王小明', 'T1', '1', '0', '0');
insert into actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpMarkDate, acpMoney, acpMemo, acpPayKind, acpBgtDepNo,
  acpUserNo, acpUserName, acpDepNo, acpPassFlag, acpUnitPassFlag, acpUnitPassDate, acpUnitPassUser, acpReadyFlag) values
 (115, 10, 0, 115, 1, '2026-12-14', 20000, '網路設備第一期', '0', 'D01', 'U01', '王小明', 'D01', '0', '1', '2026-12-14', '陳主任', '0'),
 (115, 11, 0, 115, 1, '2026-12-14', 40000, '場地租金', '0', 'D01', 'U01', '王小明', 'D01', '0', '1', '2026-12-14', '陳主任', '0'),
 (115, 12, 0, 115, 1, '2026-12-14', 30000, '講師費', '0', 'D01', 'U01', '王小明', 'D01', '0', '0', null, null, '0'),
 (115, 13, 0, 115, 1, '2026-12-14', 25000, '書報費', '0', 'D01', 'U01', '王小明', 'D01', '0', '0', null, null, '0');
insert into actVisa (acmYear, acmNo, acvNo, acmNo1, acpPayYear, acpPayNo, acvBgtDepNo, acvAccKind, acvBgtSource, codCodeVer,
  acvPlanCode, acvOutlayCode, acvMoney, acvMemo, acvBgtSourCnt, acvPrePayFlag, acvPassFlag) values
 (115, 10, 1, 0, 115, 1, 'D01', '2', '1', 1, 'P01', '02', 20000, '交換器', 0, '0', '0'),
 (115, 11, 1, 0, 115, 1, 'D01', '1', '1', 1, 'P01', '01', 30000, '場地', 0, '0', '0'),
 (115, 11, 2, 0, 115, 1, 'D01', '1', '1', 1, 'P02', '03', 10000, '布置', 0, '0', '0'),
 (115, 12, 1, 0, 115, 1, 'D01', '1', '1', 1, 'P01', '01', 30000, '鐘點費', 0, '0', '0'),
 (115, 13, 1, 0, 115, 1, 'D01', '1', '1', 1, 'P02', '03', 25000, '書報', 0, '0', '0');
insert into actPayProd (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, appFac, appMoney, appQty, appQuotFlag)
 values (115, 10, 0, 115, 1, '網通公司', 40000, 2, '0');
