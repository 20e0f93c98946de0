SELECT * FROM AuditLogs;
