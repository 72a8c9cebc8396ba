CREATE TABLE SiteSettings (Sitename nvarchar(50) NULL, Modem_PhoneNum nvarchar(255) NULL, DeviceType nvarchar(255) NULL)
