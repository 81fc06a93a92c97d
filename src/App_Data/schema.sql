-- The catalog (kinds, their items, the items' details) and the detail rows stored by the two
-- controls, with a small sample catalog. atdNameHtml holds raw inputs named '##', which the
-- controls rename when they bind.
CREATE TABLE attKind (
    atkCode NVARCHAR(10) NOT NULL PRIMARY KEY,
    atkName NVARCHAR(50) NOT NULL,
    atkOrderNo INT NULL
);
CREATE TABLE attMain (
    atmCode NVARCHAR(10) NOT NULL PRIMARY KEY,
    atmName NVARCHAR(50) NOT NULL,
    atkCode NVARCHAR(10) NOT NULL,
    atmOrderNo INT NULL
);
CREATE TABLE attDetail (
    atdNo INT NOT NULL PRIMARY KEY,
    atdNameHtml NVARCHAR(2000) NOT NULL,
    atmCode NVARCHAR(10) NOT NULL,
    atdOrderNo INT NULL
);
CREATE TABLE ActMainAtt (
    acmYear INT NOT NULL,
    acmNo INT NOT NULL,
    acmNo1 INT NOT NULL,
    acmNo2 INT NOT NULL,
    atkCode NVARCHAR(10) NOT NULL,
    atmCode NVARCHAR(10) NOT NULL,
    atdNo INT NOT NULL,
    atkName NVARCHAR(50) NULL,
    atdNameHtml NVARCHAR(4000) NULL,
    attStatus INT NULL,
    acmAtkOrderNo INT NULL,
    acmAtmOrderNo INT NULL,
    acmAttOrderNo INT NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2)
);
CREATE TABLE ActPayAtt (
    acmYear INT NOT NULL,
    acmNo INT NOT NULL,
    acmNo1 INT NOT NULL,
    acpPayYear INT NOT NULL,
    acpPayNo INT NOT NULL,
    acpPayNo1 INT NOT NULL,
    acpNo2 INT NOT NULL,
    atkCode NVARCHAR(10) NOT NULL,
    atmCode NVARCHAR(10) NOT NULL,
    atdNo INT NOT NULL,
    atkName NVARCHAR(50) NULL,
    atmName NVARCHAR(50) NULL,
    atdNameHtml NVARCHAR(4000) NULL,
    attStatus INT NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acpNo2)
);

INSERT INTO attKind (atkCode, atkName, atkOrderNo) VALUES
    ('A', 'Leave', 1),
    ('B', 'Overtime', 2);
INSERT INTO attMain (atmCode, atmName, atkCode, atmOrderNo) VALUES
    ('A1', 'Sick leave', 'A', 1),
    ('A2', 'Personal leave', 'A', 2),
    ('B1', 'Weekday overtime', 'B', 1);
INSERT INTO attDetail (atdNo, atdNameHtml, atmCode, atdOrderNo) VALUES
    (1, '<input type=''checkbox'' name=''##'' value=''Y'' /> with certificate', 'A1', 1),
    (2, 'days <input type=''text'' name=''##'' value='''' />', 'A1', 2),
    (3, '<input type=''checkbox'' name=''##'' value=''Y'' /> half day, hours <input type=''text'' name=''##'' value='''' />', 'A2', 1),
    (4, '<input type=''checkbox'' name=''##'' value=''Y'' /> paid', 'B1', 1),
    (5, 'hours <input type=''text'' name=''##'' value='''' />', 'B1', 2);
