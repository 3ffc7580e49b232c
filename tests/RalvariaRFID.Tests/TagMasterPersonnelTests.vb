' Checks that loading a TAGMASTER_XT_3 reader brings the device's person list in line with the
' MariaDB tables. The device starts with one outdated entry and one entry that has no badge in the
' database, and after sync it must hold only the database's badges. RootSql builds and changes the
' database as root through the mysql client, RFIDRun loads the reader against it, and Persons
' flattens the device's list into one string to compare. A soft delete followed by a personnel
' notification must then remove that badge from the device.
Imports Ralvaria.Utilities

''' <summary>TagMaster personnel sync against MariaDB, in its default sql_mode.</summary>
Public Class TagMasterPersonnelTests

    ''' <summary>
    ''' Sends the SQL to the mysql client on standard input. Closing the stream ends the input so
    ''' WaitForExit can return, and a nonzero exit code fails the test at setup rather than later.
    ''' </summary>
    Private Shared Sub RootSql(sSql As String)
        Dim p = Process.Start(New ProcessStartInfo("mysql", "-uroot") With {.RedirectStandardInput = True, .UseShellExecute = False})
        p.StandardInput.Write(sSql)
        p.StandardInput.Close()
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
    End Sub

    <Fact>
    Public Sub PersonnelSyncAddsEditsAndDeletesReaderUsers()
        RootSql("DROP DATABASE IF EXISTS xpe_rfid; CREATE DATABASE xpe_rfid; USE xpe_rfid;
CREATE USER IF NOT EXISTS 'xpe_rfid'@'127.0.0.1' IDENTIFIED BY 'xpe_rfid'; GRANT ALL ON xpe_rfid.* TO 'xpe_rfid'@'127.0.0.1';
SET GLOBAL init_connect = '';
CREATE TABLE users (id INT PRIMARY KEY, first_name VARCHAR(50), last_name VARCHAR(50), company_id INT, deleted_at DATETIME NULL);
CREATE TABLE badges (id INT PRIMARY KEY, user_id INT, badge_no VARCHAR(50), badge_type_id INT, activation_date DATETIME NULL, expiration_date DATETIME NULL, invalid VARCHAR(10) NULL, deleted_at DATETIME NULL);
CREATE TABLE companies (id INT PRIMARY KEY, name VARCHAR(50));
CREATE TABLE badge_types (id INT PRIMARY KEY, is_uhf TINYINT);
CREATE TABLE groups_users (id INT PRIMARY KEY, user_id INT, group_id INT, deleted_at DATETIME NULL);
CREATE TABLE groups_readers (id INT PRIMARY KEY, group_id INT, reader_id INT, timezone_id INT NULL, deleted_at DATETIME NULL);
CREATE TABLE readers (id INT PRIMARY KEY, rfid_reader_id INT, deleted_at DATETIME NULL);
CREATE TABLE rfid_readers (id INT PRIMARY KEY, deleted_at DATETIME NULL);
CREATE TABLE timezones (id INT PRIMARY KEY, name VARCHAR(20), deleted_at DATETIME NULL);
INSERT INTO users VALUES (1,'Ann','Lee',1,NULL),(2,'Bob','Ray',1,NULL);
INSERT INTO companies VALUES (1,'Acme');
INSERT INTO badge_types VALUES (1,1);
INSERT INTO badges VALUES (10,1,'AB12',1,NULL,NULL,NULL,NULL),(11,2,'CD34',1,'2025-01-02',NULL,NULL,NULL);
INSERT INTO groups_users VALUES (1,1,1,NULL),(2,2,2,NULL);
INSERT INTO groups_readers VALUES (1,1,3,NULL,NULL),(2,2,3,7,NULL);
INSERT INTO readers VALUES (3,80,NULL);
INSERT INTO rfid_readers VALUES (80,NULL);
INSERT INTO timezones VALUES (7,'Early',NULL);")
        Dim db As New cDb("Server=127.0.0.1;Port=3306;User ID=xpe_rfid;Password=xpe_rfid;Database=xpe_rfid;Pooling=false", DB_TYPES.MYSQL)
        Using dev As New TagMasterDevice("admin", "pw"), run As New RFIDRun(db:=db)
            ' Badge 10 is already on the device but under the last name Leigh, so sync must edit
            ' it to Lee. Badge 99 has no row in badges, so sync must delete it.
            dev.AddPerson("00000000000000000000AB12", "10", "Leigh", "Ann", "1999-12-30", "2037-12-30", "Acme", "1", "AAA1234", "Placeholder", "Color", "1", "1", "1", "1", "1", "1", "1", "1", "1")
            dev.AddPerson("00000000000000000000F00F", "99", "Old", "User", "1999-12-30", "2037-12-30", "Acme", "1", "AAA1234", "Placeholder", "Color", "1", "1", "1", "1", "1", "1", "1", "1", "1")
            Dim info = RFIDRun.ReaderInfo(80, RFID_READER_TYPES.TAGMASTER_XT_3, dev.Address)
            ' These credentials match the ones the device was created with.
            info.sUsername = "admin" : info.sPassword = "pw"
            run.Load(info)
            ' Field 2 is the last name and field 3 the first. Badge 10 has null dates and is
            ' expected as 1999-12-30 to 2037-12-30, while badge 11 keeps its 2025-01-02
            ' activation. Their groups reach reader 3 without and with timezone 7, giving "1,1,1"
            ' and "1,0,0".
            Dim sExpected = "00000000000000000000AB12|10|Lee|Ann|1999-12-30|2037-12-30|1,1,1;00000000000000000000CD34|11|Ray|Bob|2025-01-02|2037-12-30|1,0,0"
            Assert.True(RFIDRun.WaitFor(Function() Persons(dev) = sExpected), Persons(dev))
            ' Soft-deletes badge 11 as root. The notification makes the reader sync again, after
            ' which only badge 10 may remain.
            RootSql("UPDATE xpe_rfid.badges SET deleted_at = NOW() WHERE id = 11;")
            run.Manager.NotifyReadersToUpdatePersonel()
            Assert.True(RFIDRun.WaitFor(Function() Persons(dev) = sExpected.Split(";"c)(0)), Persons(dev))
        End Using
    End Sub

    ''' <summary>
    ''' Orders persons by their id field as text, so "10" comes before "11" and "99". It keeps
    ''' fields 0 to 5 joined by |, then fields 11 to 13 joined by commas, and separates persons with
    ''' ;.
    ''' </summary>
    Private Shared Function Persons(dev As TagMasterDevice) As String
        Return String.Join(";", dev.Persons().OrderBy(Function(p) p(1)).Select(Function(p) String.Join("|", p(0), p(1), p(2), p(3), p(4), p(5), p(11) & "," & p(12) & "," & p(13))))
    End Function
End Class
