-- Sample point-of-sale rows for stubs/start: two stores, three tills (a closed shift, an open
-- shift, no shift), and movements of each kind the reports read, before and inside the shifts.
INSERT INTO stocks VALUES (1), (2);
INSERT INTO cash VALUES (1, 'Till 1', 1, 100, 100), (2, 'Till 2', 1, 50, 50), (3, 'Till 3', 2, 0, 0);
INSERT INTO worker VALUES (1, 'Sami');
INSERT INTO shift VALUES (1, 1, 1, 1, '2026-07-31 08:00', '2026-07-31 16:00'),
    (2, 1, 1, 1, '2026-08-01 08:00', '2026-08-01 16:00'), (3, 1, 2, 1, '2026-08-01 09:00', NULL);
INSERT INTO users VALUES (1, '1234', 0), (2, 'other', 0);
-- stcode, ptype, date, time_, ctype, vcode, stype, safe, ptot, disboun, delv_v
INSERT INTO sales VALUES
    (1, 1, '2026-07-31', '1899-12-30 10:00', 0, -1, 0, 0, 500, 0, 0),
    (1, 1, '2026-08-01', '1899-12-30 10:00', 0, -1, 0, 0, 200.25, 0, 0),
    (1, 1, '2026-08-01', '1899-12-30 10:30', 0, 7, 0, 0, 80, 0, 0),
    (1, 1, '2026-08-01', '1899-12-30 11:00', 2, -1, 0, 0, 30, 0, 0),
    (1, 1, '2026-08-01', '1899-12-30 11:30', 0, -1, 2, 0, 50, 10, 0),
    (1, 1, '2026-08-01', '1899-12-30 17:00', 0, -1, 0, 0, 999, 0, 0),
    (1, 2, '2026-08-01', '1899-12-30 12:00', 0, -1, 0, 0, 120, 0, 0),
    (2, 3, '2026-07-30', NULL, 0, -1, 0, 0, 40, 0, 0);
INSERT INTO cont_pay VALUES (1, 1, '2026-08-01', '1899-12-30 12:00', 40);
INSERT INTO btran VALUES (1, 1, '2026-08-01', '1899-12-30 12:30', 1, 1, 100), (1, 1, '2026-08-01', '1899-12-30 13:00', 0, 1, 60);
INSERT INTO cach_t VALUES (1, 1, 2, 3, '2026-08-01', '1899-12-30 13:30', 70);
INSERT INTO in_out VALUES (1, 1, '2026-08-01', '1899-12-30 14:00', 0, 15), (1, 1, '2026-08-01', '1899-12-30 14:10', 1, 25);
INSERT INTO dailyexp VALUES (1, 1, '2026-08-01', '1899-12-30 14:20', 0, 12);
INSERT INTO mor_les VALUES (1, 1, '2026-08-01', '1899-12-30 14:30', -5), (1, 2, '2026-08-01', '1899-12-30 14:30', 3);
INSERT INTO vencuspay VALUES (1, 1, '2026-08-01', '1899-12-30 14:40', 1, 2, 45), (1, 1, '2026-08-01', '1899-12-30 14:50', 1, 1, 20);
INSERT INTO boun VALUES (1, 1, '2026-08-01', '1899-12-30 15:00', 8, 0, 0, NULL, NULL);
