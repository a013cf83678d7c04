-- Sample logins: an admin with access, an admin whose access flag is off, a user who is not an admin.
INSERT INTO Contacts (username, Password, AdminAccess, FirstName, AccountAccess) VALUES
    ('admin', 'admin123', 1, 'Ada', 1),
    ('blocked', 'blocked123', 1, 'Bob', 0),
    ('user', 'user123', 0, 'Una', 1);
