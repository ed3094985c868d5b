-- LaunchBOF's tables (SQL Server), with the columns that frmLaunchBOF reads and writes.
CREATE SCHEMA lanrania_com_ant
GO
CREATE TABLE lanrania_com_ant.tech_usuario (
    techusu_id int NOT NULL PRIMARY KEY,
    pais_id int NOT NULL
)
GO
CREATE TABLE lanrania_com_ant.tech_licencia (
    techlic_codigo nvarchar(50) NOT NULL PRIMARY KEY,
    techusu_id int NOT NULL
)
GO
CREATE TABLE area_launcher (
    arealaun_id int NOT NULL PRIMARY KEY,
    arealaun_nombre nvarchar(100) NOT NULL
)
GO
CREATE TABLE launcher (
    launch_id int NOT NULL PRIMARY KEY,
    prodlaun_id int NOT NULL,
    pais_id int NOT NULL,
    zonalaun_id int NOT NULL,
    techusu_id int NOT NULL,
    arealaun_id int NOT NULL,
    launch_maquina nvarchar(100) NOT NULL,
    launch_nombre nvarchar(100) NOT NULL,
    launch_licencia nvarchar(50) NOT NULL,
    launch_version int NOT NULL,
    launch_estatus int NOT NULL
)
GO
CREATE TABLE launcher_descarga (
    launch_id int NOT NULL,
    laundes_descripcion nvarchar(200) NOT NULL,
    laundes_url nvarchar(400) NOT NULL,
    laundes_archivo nvarchar(100) NOT NULL,
    laundes_nombre nvarchar(100) NOT NULL,
    laundes_ext nvarchar(10) NOT NULL,
    laundes_directorio nvarchar(200) NOT NULL,
    laundes_version_prod nvarchar(100) NOT NULL,
    laundes_estatus int NOT NULL
)
GO
