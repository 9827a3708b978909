create table price (Id bigint not null, IDNom bigint, ScanCode char(12), Name char(100), Price numeric(14,2),
    Meas char(25), CSN int, [Off] int, NDS int, Sklad binary(16), Special int, Gift int)
create table upprice (Id bigint not null, IDNom bigint, ScanCode char(12), Name char(100), Price numeric(14,2),
    Meas char(25), CSN int, [Off] int, NDS int, Sklad binary(16), Special int, Gift int)
