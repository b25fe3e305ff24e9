-- config: site settings read by getConfig/setConfig
CREATE TABLE config (
  config_variable TEXT COLLATE NOCASE PRIMARY KEY,
  config_value TEXT COLLATE NOCASE
);

-- Admin: id 1 is the super administrator; flag lists the granted areas
CREATE TABLE Admin (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  username TEXT COLLATE NOCASE,
  password TEXT COLLATE NOCASE,
  flag TEXT COLLATE NOCASE
);

-- ProdClass: one row per middle class, grouped by large class
CREATE TABLE ProdClass (
  ClassId INTEGER PRIMARY KEY AUTOINCREMENT,
  LarSeq INTEGER,
  LarCode TEXT COLLATE NOCASE,
  MidSeq INTEGER,
  MidCode TEXT COLLATE NOCASE
);

CREATE TABLE ProdMain (
  ProdNum INTEGER PRIMARY KEY AUTOINCREMENT,
  ProdId TEXT COLLATE NOCASE,
  ProdName TEXT COLLATE NOCASE,
  Model TEXT COLLATE NOCASE,
  PriceOrigin CURRENCY,
  PriceList CURRENCY,
  LarCode TEXT COLLATE NOCASE,
  MidCode TEXT COLLATE NOCASE,
  ProdDisc TEXT COLLATE NOCASE,
  ImgPrev TEXT COLLATE NOCASE,
  ImgPrevWidth INTEGER,
  ImgPrevHeight INTEGER,
  ImgFull TEXT COLLATE NOCASE,
  ImgFullWidth INTEGER,
  ImgFullHeight INTEGER,
  FileOther BIT,
  Quantity INTEGER,
  MemoSpec TEXT COLLATE NOCASE,
  Remark TEXT COLLATE NOCASE,
  tejia TEXT COLLATE NOCASE,
  Marquee TEXT COLLATE NOCASE,
  Online BIT,
  ClickTimes INTEGER DEFAULT 0,
  AddDate DATETIME DEFAULT (datetime('now','localtime'))
);

-- FileOther: extra pictures of a product
CREATE TABLE FileOther (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  ProdId TEXT COLLATE NOCASE,
  FilePath TEXT COLLATE NOCASE
);

CREATE TABLE ProdType (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  ProdId TEXT COLLATE NOCASE
);

-- Kou: member grades; UserMain.UserType holds Kou.UserType, UserKou is out of 10 (10 = no discount)
CREATE TABLE Kou (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  UserType TEXT COLLATE NOCASE,
  UserKou DOUBLE
);

-- UserMain: Status is 正常, 凍結 or 刪除; Sex and WantMessage are '1'/'0'
CREATE TABLE UserMain (
  UserNum INTEGER PRIMARY KEY AUTOINCREMENT,
  UserId TEXT COLLATE NOCASE,
  UserPassword TEXT COLLATE NOCASE,
  UserName TEXT COLLATE NOCASE,
  UserMail TEXT COLLATE NOCASE,
  UserType TEXT COLLATE NOCASE,
  UserKou DOUBLE,
  ZipCode TEXT COLLATE NOCASE,
  City TEXT COLLATE NOCASE,
  Address TEXT COLLATE NOCASE,
  CompPhone TEXT COLLATE NOCASE,
  Sex TEXT COLLATE NOCASE,
  Birthday TEXT COLLATE NOCASE,
  WantMessage TEXT COLLATE NOCASE,
  Memo TEXT COLLATE NOCASE,
  Status TEXT COLLATE NOCASE DEFAULT '正常',
  SignDate DATETIME DEFAULT (datetime('now','localtime')),
  IP TEXT COLLATE NOCASE,
  LastLogin DATETIME
);

-- Paydefault: payment types
CREATE TABLE Paydefault (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  paytype TEXT COLLATE NOCASE,
  paymentmessage TEXT COLLATE NOCASE,
  paymark TEXT COLLATE NOCASE,
  payurl TEXT COLLATE NOCASE
);

-- Carriage: carriage types
CREATE TABLE Carriage (
  Num INTEGER PRIMARY KEY AUTOINCREMENT,
  CarriageType TEXT COLLATE NOCASE,
  CarriageCost CURRENCY
);

-- OrderStatusType: Status '99' is the completed state
CREATE TABLE OrderStatusType (
  Status TEXT COLLATE NOCASE PRIMARY KEY,
  StatusDefine TEXT COLLATE NOCASE
);

-- OrderList: pei/fei are the carriage type and cost, thiskou the member discount out of 10
CREATE TABLE OrderList (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  OrderNum TEXT COLLATE NOCASE,
  UserId TEXT COLLATE NOCASE,
  UserName TEXT COLLATE NOCASE,
  Sex TEXT COLLATE NOCASE,
  UserMail TEXT COLLATE NOCASE,
  CompPhone TEXT COLLATE NOCASE,
  ZipCode TEXT COLLATE NOCASE,
  Address TEXT COLLATE NOCASE,
  RecUserName TEXT COLLATE NOCASE,
  RecCompPhone TEXT COLLATE NOCASE,
  RecZipCode TEXT COLLATE NOCASE,
  RecAddress TEXT COLLATE NOCASE,
  Recmail TEXT COLLATE NOCASE,
  RecTime TEXT COLLATE NOCASE,
  gettime TEXT COLLATE NOCASE,
  OrderSum CURRENCY,
  pei TEXT COLLATE NOCASE,
  fei CURRENCY,
  PayType TEXT COLLATE NOCASE,
  thiskou DOUBLE,
  Notes TEXT COLLATE NOCASE,
  Memo TEXT COLLATE NOCASE,
  Status TEXT COLLATE NOCASE DEFAULT '1',
  OrderTime DATETIME DEFAULT (datetime('now','localtime')),
  LastModifytime DATETIME,
  del BIT DEFAULT 0
);

CREATE TABLE OrderDetail (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  OrderNum TEXT COLLATE NOCASE,
  UserId TEXT COLLATE NOCASE,
  ProdId TEXT COLLATE NOCASE,
  ProdName TEXT COLLATE NOCASE,
  Model TEXT COLLATE NOCASE,
  ProdUnit INTEGER,
  BuyPrice CURRENCY,
  pei TEXT COLLATE NOCASE,
  fei CURRENCY
);

-- Feedback: guest book; Online is '1' (shown) or '0' (hidden)
CREATE TABLE Feedback (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  UserId TEXT COLLATE NOCASE,
  UserName TEXT COLLATE NOCASE,
  UserMail TEXT COLLATE NOCASE,
  Comments TEXT COLLATE NOCASE,
  Postdate DATETIME DEFAULT (datetime('now','localtime')),
  Replay TEXT COLLATE NOCASE,
  ReplayDate DATETIME,
  Replayer TEXT COLLATE NOCASE,
  Online TEXT COLLATE NOCASE,
  IP TEXT COLLATE NOCASE,
  Del BIT DEFAULT 0
);

CREATE TABLE News (
  NewsID INTEGER PRIMARY KEY AUTOINCREMENT,
  NewsTitle TEXT COLLATE NOCASE,
  NewsContain TEXT COLLATE NOCASE,
  PubDate DATETIME,
  OffDate DATETIME,
  Publisher TEXT COLLATE NOCASE,
  Online BIT,
  uup INTEGER
);

-- hand: messages to members; name is the member's UserId or 'ALL', fname the sender
CREATE TABLE hand (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  name TEXT COLLATE NOCASE,
  neirong TEXT COLLATE NOCASE,
  riqi DATETIME DEFAULT (datetime('now','localtime')),
  fname TEXT COLLATE NOCASE,
  isnew TEXT COLLATE NOCASE DEFAULT '1'
);

-- Marquee: advertisement lines
CREATE TABLE Marquee (
  MarNum INTEGER PRIMARY KEY AUTOINCREMENT,
  Content TEXT COLLATE NOCASE,
  Url TEXT COLLATE NOCASE,
  target TEXT COLLATE NOCASE
);

CREATE TABLE faq (
  ID INTEGER PRIMARY KEY AUTOINCREMENT,
  Class TEXT COLLATE NOCASE,
  Query TEXT COLLATE NOCASE,
  Answer TEXT COLLATE NOCASE,
  addtime DATETIME DEFAULT (datetime('now','localtime')),
  online BIT DEFAULT 1
);

INSERT INTO config (config_variable, config_value) VALUES
  ('Sitename', '我的網路商店'),
  ('TitleMessage', '歡迎光臨我的網路商店'),
  ('HeaderHello', '您好，歡迎光臨！'),
  ('Poweredby', '網路商店系統'),
  ('Copyright', 'Copyright © 我的網路商店 版權所有'),
  ('adm_name', '商店管理員'),
  ('adm_mail', 'service@example.com'),
  ('adm_addr', '台北市中正區範例路1號'),
  ('adm_tel', '02-1234-5678'),
  ('adm_fax', '02-1234-5679'),
  ('adm_msn', 'service@example.com'),
  ('SMTPServer', '127.0.0.1'),
  ('SMTPLoginName', ''),
  ('SMTPPassword', ''),
  ('SiteMessage', ''),
  ('SiteMemo', ''),
  ('SignMemo', ''),
  ('PriceOrigin', '原價'),
  ('PriceList', '售價'),
  ('UsedCustomHome', 'False'),
  ('HomePageContent', '<p>歡迎光臨我的網路商店！</p>'),
  ('OtherProdRange', 'False'),
  ('SearchShowFullResult', 'False'),
  ('dscount', '0'),
  ('SerialNo', ''),
  ('UrlHash', ''),
  ('page_Name', '關於我們'),
  ('page', '<p>歡迎光臨我的網路商店。</p>');

INSERT INTO Admin (ID, username, password, flag) VALUES
  (1, 'admin', 'admin', 'config,administrator,client,manager,message,news,order,product,advertisement,clearall');

INSERT INTO Kou (ID, UserType, UserKou) VALUES (1, '一般會員', 10);

INSERT INTO OrderStatusType (Status, StatusDefine) VALUES
  ('1', '新訂單'),
  ('2', '處理中'),
  ('3', '已出貨'),
  ('99', '交易完成');
