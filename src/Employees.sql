CREATE TABLE [dbo].[Employees] (
    [EmployeeID] int IDENTITY(1,1) PRIMARY KEY,
    [LastName] nvarchar(20) NOT NULL,
    [FirstName] nvarchar(10) NOT NULL,
    [Title] nvarchar(30) NULL,
    [Photo] image NULL
);
