-- Small sample of the accounting system's data (not here: it enters vouchers and payments), so a person can try the pages.
INSERT INTO departments (depCode, depName) VALUES ('A1', '總務處'), ('B2', '研發處');
INSERT INTO plans (codCodeVer, plnPlanCode, plnPlanName) VALUES (115, 'P01', '行政業務'), (115, 'P02', '研究計畫');
INSERT INTO outlays (codCodeVer, plnPlanCode, oulOutlayCode, oulOutlayName) VALUES
    (115, 'P01', 'O11', '國內旅費'), (115, 'P01', 'O12', '國外旅費'), (115, 'P02', 'O21', '研究旅費');
INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmKidNum, acmWorkUnitNo, acmWorkUserNo, acmMemo, acmBatchMemo) VALUES
    (115, 1, 'TR', 'Trl1', 'A1', 'U001', '出差台北', ''),
    (115, 2, 'TR', 'Trl1', 'A1', 'U002', '出差台中', ''),
    (115, 3, 'OT', 'Other', 'B2', 'U003', '研討會', '');
INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acpTrlEmpName, acdTrlDate, acdTrlEDate, acpMemo, acpBatchMemo, acpGroupNo) VALUES
    (115, 1, 115, 1, '王小明', '2026-03-02', '2026-03-03', '出差台北', '', ''),
    (115, 2, 115, 2, '李小華', '2026-03-05', '2026-03-06', '出差台中', '', ''),
    (115, 3, 115, 3, '王小明', '2026-03-10', '2026-03-12', '研討會', '', '');
INSERT INTO actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acmNoPrv,
    acvBgtDepCode, acvPlanCode, acvOutlayCode, acvMoney, acvMemo) VALUES
    (115, 1, 1, 101, 1, 0, 0, 115, 1, 1, 1, 'A1', 'P01', 'O11', 1200, '高鐵'),
    (115, 2, 1, 102, 1, 0, 0, 115, 2, 1, 2, 'A1', 'P01', 'O11', 800, '客運'),
    (115, 3, 1, 103, 1, 0, 0, 115, 3, 1, 3, 'B2', 'P02', 'O21', 2500, '住宿');
