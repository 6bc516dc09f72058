-- Tables read by src/Rutinas.vb (login, connection data and menus). Table names are
-- case-sensitive on Linux. Passwords are stored as SHA1('GarsaNor.' + password) in lower-case hex.

CREATE TABLE GruposUsuarios (
    idGrupo INT NOT NULL PRIMARY KEY,
    idGrupoMenu INT NOT NULL
);

CREATE TABLE grupobd (
    idgrupobd INT NOT NULL PRIMARY KEY
);

CREATE TABLE Usuarios (
    idUsuarios INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Usuario VARCHAR(50) NOT NULL UNIQUE,
    SHA1passwd CHAR(40) NOT NULL,
    idGrupo INT NOT NULL,
    idGrupobd INT NOT NULL,
    FOREIGN KEY (idGrupo) REFERENCES GruposUsuarios (idGrupo),
    FOREIGN KEY (idGrupobd) REFERENCES grupobd (idgrupobd)
);

-- One row for each database of a group; the first one holds the menus.
CREATE TABLE conexionesbd (
    idconexionesbd INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    idgrupobd INT NOT NULL,
    Usuario VARCHAR(50) NOT NULL,
    Password VARCHAR(100) NOT NULL,
    Esquema VARCHAR(64) NOT NULL,
    ServidorLocal VARCHAR(100) NOT NULL,
    PuertoLocal INT NOT NULL,
    ServidorRemoto VARCHAR(100) NOT NULL,
    PuertoRemoto INT NOT NULL,
    FOREIGN KEY (idgrupobd) REFERENCES grupobd (idgrupobd)
);

-- Top items have the group's idGrupoMenu and no idMenuPadre; their children have idMenuPadre
-- and no idGrupoMenu.
CREATE TABLE menus (
    idMenus INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    idGrupoMenu INT NULL,
    idMenuPadre INT NULL,
    Orden INT NOT NULL DEFAULT 0,
    Texto VARCHAR(100) NOT NULL,
    Accion VARCHAR(200) NULL,
    Ayuda VARCHAR(200) NULL,
    FOREIGN KEY (idMenuPadre) REFERENCES menus (idMenus)
);
