-- lawfirm.mdb schema (SQLite) with the rows the program needs at start
CREATE TABLE 律所 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
律所名称 TEXT
);
CREATE TABLE 用户 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
用户名 TEXT,
密码 TEXT,
email TEXT,
cid TEXT,
reg BOOLEAN,
rcode TEXT,
rtype TEXT,
uid TEXT
);
CREATE TABLE Users (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
Name TEXT COLLATE NOCASE,
"Group" TEXT COLLATE NOCASE,
Password TEXT,
userid TEXT,
username TEXT
);
CREATE TABLE userdata (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
UserName TEXT,
dataqx TEXT
);
CREATE TABLE groups (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
gname TEXT,
qx TEXT
);
CREATE TABLE menu (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
groups TEXT,
mname TEXT
);
CREATE TABLE reguser (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
username TEXT,
pwd TEXT,
email TEXT,
lvsuo TEXT,
regtime DATETIME,
type TEXT,
cid TEXT
);
CREATE TABLE "update" (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
updateflag TEXT,
type TEXT
);
CREATE TABLE ftpserver (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
server TEXT,
loguser TEXT,
pwd TEXT
);
CREATE TABLE 律师信息 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
律师编号 TEXT UNIQUE,
姓名 TEXT,
入所时间 DATETIME
);
CREATE TABLE 案件信息 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
案件编号 TEXT,
案件名称 TEXT,
案号 TEXT,
案件类型 TEXT,
案由分类 TEXT,
主办律师 TEXT,
当事人 TEXT,
对方当事人 TEXT,
受理日期 DATETIME,
立案时间 DATETIME,
标的额 REAL,
代理费 REAL,
扣除税费 REAL,
结算状态 TEXT,
扩展1 TEXT,
扩展2 TEXT,
扩展3 TEXT,
开庭时间 DATETIME,
举证期限日 DATETIME,
管辖权截止日 DATETIME,
判决送达时间 DATETIME,
裁定送达时间 DATETIME
);
CREATE TABLE 律师个人户 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
律师编号 TEXT,
案件编号 TEXT,
结算单号 TEXT,
记账日期 DATETIME,
费用类别 TEXT,
方向 TEXT,
付款方式 TEXT,
律所账户 TEXT,
金额 REAL,
状态 TEXT,
_Locked BOOLEAN
);
CREATE TABLE 提成明细 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
结算单号 TEXT
);
CREATE TABLE 发票记录 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
律师编号 TEXT,
案件编号 TEXT,
发票号 TEXT,
收票人 TEXT,
发票日期 DATETIME,
状态 TEXT
);
CREATE TABLE 手续领取表 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
律师编号 TEXT,
手续编号 TEXT,
手续类别 TEXT,
状态 TEXT,
_Locked BOOLEAN
);
CREATE TABLE 案件进展 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
案件编号 TEXT,
案件进展 TEXT
);
CREATE TABLE 保全信息 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
案件编号 TEXT,
内容 TEXT
);
CREATE TABLE 对方当事人信息 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
案件编号 TEXT,
名称 TEXT
);
CREATE TABLE 当事人信息 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
案件编号 TEXT,
名称 TEXT
);
CREATE TABLE 案例法规库 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
案件编号 TEXT,
主题 TEXT,
关键词1 TEXT,
关键词2 TEXT,
关键词3 TEXT,
类型 TEXT,
分类 TEXT,
delflag BOOLEAN DEFAULT 0
);
CREATE TABLE 法规库分类 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
上级 TEXT,
名称 TEXT
);
CREATE TABLE 案由分类 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
一级 TEXT,
二级 TEXT,
三级 TEXT,
四级 TEXT
);
CREATE TABLE 工作流程模板 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
模板名称 TEXT,
说明 TEXT
);
CREATE TABLE 模板明细 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
模板ID INTEGER,
流程节点 TEXT,
顺序 TEXT
);
CREATE TABLE 收支记录 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
发生日期 DATETIME,
收支类型 TEXT,
收支方向 TEXT,
收入金额 REAL,
支出金额 REAL,
经办人 TEXT,
律所账户 TEXT
);
CREATE TABLE 收支类型 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
类型名称 TEXT
);
CREATE TABLE 律所账户 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
账户编号 TEXT,
账户余额 REAL
);
CREATE TABLE 咨询记录 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
咨询时间 DATETIME,
当事人 TEXT,
接待律师 TEXT,
咨询事项 TEXT
);
CREATE TABLE 顾问单位 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
单位编码 TEXT,
单位名称 TEXT,
顾问费 REAL
);
CREATE TABLE 工作记录 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
单位ID TEXT,
开始时间 DATETIME,
结束时间 DATETIME,
工作时长 REAL,
收费金额 REAL,
事务类型 TEXT,
业务类型 TEXT,
工作内容 TEXT
);
CREATE TABLE 贷款案件 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
单位ID TEXT,
贷款方 TEXT,
案件名称 TEXT,
传票开庭时间 DATETIME,
公告开庭时间 DATETIME
);
CREATE TABLE 顾问合同 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
单位ID TEXT
);
CREATE TABLE 销售机会 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
客户名称 TEXT,
联系电话 TEXT,
销售人员 TEXT,
销售阶段 TEXT,
律师编号 TEXT,
律师姓名 TEXT
);
CREATE TABLE 联系记录 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
销售机会ID INTEGER,
联系日期 DATETIME
);
CREATE TABLE 事务类型 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
类型名称 TEXT
);
CREATE TABLE 业务类型 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
业务名称 TEXT
);
CREATE TABLE 受理机关 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
名称 TEXT
);
CREATE TABLE 提醒 (
_Identify INTEGER PRIMARY KEY AUTOINCREMENT,
内容 TEXT
);
CREATE VIEW 案件视图 AS SELECT _Identify, 案件编号, 主办律师, 当事人, 结算状态 FROM 案件信息;
CREATE VIEW 案号视图 AS SELECT _Identify, 案件编号, 主办律师 AS 律师编号 FROM 案件信息;
INSERT INTO 律所 (律所名称) VALUES ('');
INSERT INTO 用户 (用户名, 密码, email, cid, reg, rcode, rtype, uid) VALUES ('', '', '', '', 0, '', '', '');
INSERT INTO ftpserver (server, loguser, pwd) VALUES ('', '', '');
INSERT INTO 案由分类 (一级, 二级, 三级, 四级) VALUES ('民事', '合同纠纷', '买卖合同纠纷', '分期付款买卖合同纠纷');
INSERT INTO 案由分类 (一级, 二级, 三级, 四级) VALUES ('民事', '合同纠纷', '借款合同纠纷', '民间借贷纠纷');
INSERT INTO 案由分类 (一级, 二级, 三级, 四级) VALUES ('民事', '劳动争议', '劳动合同纠纷', '追索劳动报酬纠纷');
INSERT INTO "update" (updateflag, type) VALUES ('0', 'col');
INSERT INTO "update" (updateflag, type) VALUES ('0', 'add');
INSERT INTO groups (gname, qx) VALUES ('管理员', '');
INSERT INTO Users (Name, "Group", Password, userid, username) VALUES ('admin', '管理员', '', '', '');
INSERT INTO menu (groups, mname) VALUES ('系统管理', '主界面');
INSERT INTO menu (groups, mname) VALUES ('系统管理', '用户管理');
INSERT INTO menu (groups, mname) VALUES ('系统管理', '用户选择');
INSERT INTO menu (groups, mname) VALUES ('系统管理', '修改密码');
INSERT INTO menu (groups, mname) VALUES ('系统管理', '用户注册');
INSERT INTO menu (groups, mname) VALUES ('系统管理', '关于');
INSERT INTO menu (groups, mname) VALUES ('系统管理', '提醒');
INSERT INTO menu (groups, mname) VALUES ('律师业务', '律师收支记账');
INSERT INTO menu (groups, mname) VALUES ('律师业务', '律师费用记账');
INSERT INTO menu (groups, mname) VALUES ('律师业务', '律师开票');
INSERT INTO menu (groups, mname) VALUES ('律师业务', '手续领取');
INSERT INTO menu (groups, mname) VALUES ('案件业务', '案件管理');
INSERT INTO menu (groups, mname) VALUES ('案件业务', '案件编辑');
INSERT INTO menu (groups, mname) VALUES ('案件业务', '案件编辑new');
INSERT INTO menu (groups, mname) VALUES ('案件业务', '保全信息编辑');
INSERT INTO menu (groups, mname) VALUES ('案件业务', '案例法规编辑');
INSERT INTO menu (groups, mname) VALUES ('案件业务', '案源编辑');
INSERT INTO menu (groups, mname) VALUES ('财务管理', '发票管理');
INSERT INTO menu (groups, mname) VALUES ('财务管理', '发票编辑');
INSERT INTO menu (groups, mname) VALUES ('财务管理', '收支记录新增');
INSERT INTO menu (groups, mname) VALUES ('财务管理', '收支统计');
INSERT INTO menu (groups, mname) VALUES ('财务管理', '收支统计1');
INSERT INTO menu (groups, mname) VALUES ('财务管理', '案件收入');
INSERT INTO menu (groups, mname) VALUES ('财务管理', '经营报表');
INSERT INTO menu (groups, mname) VALUES ('咨询顾问', '咨询管理');
INSERT INTO menu (groups, mname) VALUES ('咨询顾问', '咨询登记');
INSERT INTO menu (groups, mname) VALUES ('咨询顾问', '顾问单位');
INSERT INTO menu (groups, mname) VALUES ('咨询顾问', '顾问单位编辑');
INSERT INTO menu (groups, mname) VALUES ('咨询顾问', '工作记录编辑');
INSERT INTO menu (groups, mname) VALUES ('咨询顾问', '贷款案件编辑');
INSERT INTO menu (groups, mname) VALUES ('法规库', '案例法规库');
INSERT INTO menu (groups, mname) VALUES ('法规库', '法规编辑');
INSERT INTO menu (groups, mname) VALUES ('法规库', '法规库分类');
INSERT INTO menu (groups, mname) VALUES ('基础资料', '受理机关');
INSERT INTO menu (groups, mname) VALUES ('基础资料', '事务类型');
INSERT INTO menu (groups, mname) VALUES ('基础资料', '业务类型');
