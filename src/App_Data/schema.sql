-- The tables the Send Email window uses (PostgreSQL), with only the columns it reads and writes.
CREATE TABLE UserAccounts (UserID serial PRIMARY KEY, FirstName text, Surname text, EmailAddress text);
CREATE TABLE EmailTemplates (Category text, EmailSubject text, EmailBody text);
CREATE TABLE SelfDestruct (SelfDestructID serial PRIMARY KEY, Reason text, ToEmailAddress text);
CREATE TABLE PasswordLists (PasswordListID serial PRIMARY KEY, PasswordList text);
CREATE TABLE Passwords (PasswordID serial PRIMARY KEY, PasswordListID int, Title text);
CREATE TABLE Auditing (DateTime timestamp, Activity text, Description text, PasswordListID int, PasswordID int);
CREATE TABLE DebugInfo (DateTime timestamp, Category text, Message text, Type text);
INSERT INTO EmailTemplates VALUES ('Self Destruct Message Email', 'A message for you that will self destruct',
'<p>Hi [ToFirstName],</p><p>[UserName] has sent you a message that is destroyed once read: [URL]</p><p>The link expires in [ExpirePeriod]. Your user ID: [ToUserID]</p><p>Sent from <a href="[SiteURL]">[SiteURL]</a>, version [Version].</p>');
