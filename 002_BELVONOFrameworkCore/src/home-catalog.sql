-- The tables and procedures of the SOS Home main catalog that KeepAlive and Revisions.Commit use,
-- with only the columns the code reads or writes. The installer runs it on the main catalog
-- (maincat=1 in conf.txt); the revision catalogs (mmupdate<n>) get their own curriculum_revision.
create table curriculum_revision (
    namespace varchar(100) not null,
    folder varchar(100) not null,
    filename varchar(100) not null,
    revision int not null,
    xml nvarchar(max) null,
    modifieddate datetime null,
    primary key (namespace, folder, filename)
)
create table keepalive (
    id uniqueidentifier not null primary key,
    name varchar(100) not null,
    seconds int not null,
    pid int not null,
    ip varchar(50) null,
    netbios varchar(50) null,
    lastping datetime not null
)
create table student_assignment (
    id int not null primary key,
    namespace varchar(100) not null,
    folder varchar(100) not null
)
create table presentation_output (
    student_assignment_id int not null,
    html nvarchar(max) null
)
GO
-- A named lock: C takes it unless a live row (last ping plus seconds not yet past) holds the name,
-- U pings it while it lives, D releases it. KeepAliveException reads the errors: severity 11,
-- state 1 for a name in use (with its holder), state 2 for an expired or missing row.
create procedure KeepAlive
    @CRUD char(1),
    @Id uniqueidentifier,
    @Name varchar(100) = null,
    @Seconds int = null,
    @Pid int = null,
    @Ip varchar(50) = null,
    @NetBios varchar(50) = null
as
begin
    if @CRUD = 'C'
    begin
        declare @holderNetBios varchar(50), @holderIp varchar(50), @holderPid int
        select @holderNetBios = netbios, @holderIp = ip, @holderPid = pid from keepalive
        where name = @Name and dateadd(second, seconds, lastping) > getdate()
        if @holderPid is not null
            raiserror('In use;computer:%s,ip:%s,pid:%d', 11, 1, @holderNetBios, @holderIp, @holderPid)
        else
            insert into keepalive (id, name, seconds, pid, ip, netbios, lastping)
            values (@Id, @Name, @Seconds, @Pid, @Ip, @NetBios, getdate())
    end
    else if @CRUD = 'U'
    begin
        if not exists (select * from keepalive where id = @Id and dateadd(second, seconds, lastping) > getdate())
            raiserror('Expired', 11, 2)
        else
            update keepalive set lastping = getdate() where id = @Id
    end
    else if @CRUD = 'D'
        delete from keepalive where id = @Id
end
GO
-- Keeps one row per namespace, folder and file name: the newest XML revision Commit saves.
create procedure SaveAssignmentRevision
    @namespace varchar(100),
    @folder varchar(100),
    @filename varchar(100),
    @revision int,
    @XML nvarchar(max),
    @modifieddate datetime
as
begin
    if exists (select * from curriculum_revision where namespace = @namespace and folder = @folder and filename = @filename)
        update curriculum_revision set revision = @revision, xml = @XML, modifieddate = @modifieddate
        where namespace = @namespace and folder = @folder and filename = @filename
    else
        insert into curriculum_revision (namespace, folder, filename, revision, xml, modifieddate)
        values (@namespace, @folder, @filename, @revision, @XML, @modifieddate)
end
GO
