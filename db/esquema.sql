-- Schema of the grades database, in MariaDB's dialect: the tables and stored procedures that the
-- library calls. Loaded by stubs/iniciar.sh; it holds no rows.
-- Exam types are the library's TIPOSEXAMEN codes (1-3 parciales, 4 ordinario, 5 extraordinario,
-- 6 título, 7 regularización), except in kardex, where clave_tipo_examen is 1 ordinario,
-- 2 extraordinario, 3 título, 4 regularización.

DROP TABLE IF EXISTS alumnos, materias, inscripciones, calificaciones, kardex, gruposExamenes, Alumnos_Faltan_Calificaciones;

CREATE TABLE alumnos (
  clave_unica INT PRIMARY KEY,
  nombre VARCHAR(100) NOT NULL
);

CREATE TABLE materias (
  clave_materia INT PRIMARY KEY,
  area INT NOT NULL,
  numero_examenes INT NOT NULL
);

-- clave_materia_insertar is the subject under which the student's kardex rows are written.
CREATE TABLE inscripciones (
  clave_ciclo_escolar CHAR(9) NOT NULL,
  periodo CHAR(2) NOT NULL,
  clave_materia INT NOT NULL,
  clave_grupo VARCHAR(3) NOT NULL,
  clave_unica INT NOT NULL,
  clave_materia_insertar INT NOT NULL,
  PRIMARY KEY (clave_ciclo_escolar, periodo, clave_materia, clave_grupo, clave_unica)
);

-- Grades captured by the professors; numero_parcial holds the exam type.
CREATE TABLE calificaciones (
  clave_ciclo_escolar CHAR(9) NOT NULL,
  periodo CHAR(2) NOT NULL,
  clave_materia INT NOT NULL,
  clave_grupo VARCHAR(3) NOT NULL,
  clave_unica INT NOT NULL,
  numero_parcial INT NOT NULL,
  calificacion VARCHAR(5),
  publicada INT NOT NULL
);

CREATE TABLE kardex (
  clave_ciclo_escolar CHAR(9) NOT NULL,
  periodo CHAR(2) NOT NULL,
  clave_unica INT NOT NULL,
  clave_materia INT NOT NULL,
  clave_tipo_examen INT NOT NULL,
  calificacion VARCHAR(5)
);

-- The term's exams, one row a subject, group, exam type and professor.
CREATE TABLE gruposExamenes (
  CLAVE_CICLO_ESCOLAR CHAR(9) NOT NULL,
  PERIODO CHAR(2) NOT NULL,
  clave_tipo_examen INT NOT NULL,
  rpe_profesor INT NOT NULL,
  CLAVE_MATERIA INT NOT NULL,
  clave_grupo VARCHAR(3) NOT NULL,
  alumnos_faltan INT NOT NULL DEFAULT 0
);

CREATE TABLE Alumnos_Faltan_Calificaciones (
  clave_unica INT NOT NULL,
  clave_materia INT NOT NULL,
  clave_grupo VARCHAR(3) NOT NULL,
  tipo_examen INT NOT NULL,
  publicada INT NOT NULL,
  ordinario INT NOT NULL,
  PRIMARY KEY (clave_unica, clave_materia, clave_grupo, tipo_examen, ordinario)
);

DELIMITER //

DROP PROCEDURE IF EXISTS Consulta_Grupos //
CREATE PROCEDURE Consulta_Grupos(IN p_ciclo CHAR(9), IN p_periodo CHAR(2))
BEGIN
  SELECT DISTINCT CLAVE_MATERIA AS clave_materia, clave_grupo
  FROM gruposExamenes
  WHERE CLAVE_CICLO_ESCOLAR = p_ciclo AND PERIODO = p_periodo
  ORDER BY clave_materia, clave_grupo;
END //

-- Nine result sets, in the order of BuscarAlumnos.TABLAS.
DROP PROCEDURE IF EXISTS Consulta_Capturas7 //
CREATE PROCEDURE Consulta_Capturas7(IN p_ciclo CHAR(9), IN p_periodo CHAR(2), IN p_grupo CHAR(3),
                                    IN p_materia INT, IN p_examen_regu INT, IN p_ordinario INT)
BEGIN
  -- INSCRIP
  SELECT i.clave_unica, a.nombre AS alumno
  FROM inscripciones i JOIN alumnos a ON a.clave_unica = i.clave_unica
  WHERE i.clave_ciclo_escolar = p_ciclo AND i.periodo = p_periodo AND i.clave_materia = p_materia AND i.clave_grupo = p_grupo
  ORDER BY i.clave_unica;
  -- PARCIAL_PUB
  SELECT clave_unica, numero_parcial, calificacion
  FROM calificaciones
  WHERE clave_ciclo_escolar = p_ciclo AND periodo = p_periodo AND clave_materia = p_materia AND clave_grupo = p_grupo AND publicada = 1;
  -- CALIF_NO_PUB
  SELECT clave_unica, numero_parcial
  FROM calificaciones
  WHERE clave_ciclo_escolar = p_ciclo AND periodo = p_periodo AND clave_materia = p_materia AND clave_grupo = p_grupo AND publicada = 0;
  -- KARDEX
  SELECT k.clave_unica, k.clave_materia, k.clave_tipo_examen, k.calificacion
  FROM kardex k JOIN inscripciones i ON i.clave_unica = k.clave_unica AND i.clave_materia_insertar = k.clave_materia
  WHERE i.clave_ciclo_escolar = p_ciclo AND i.periodo = p_periodo AND i.clave_materia = p_materia AND i.clave_grupo = p_grupo
    AND k.clave_ciclo_escolar = p_ciclo AND k.periodo = p_periodo;
  -- AREA
  SELECT area FROM materias WHERE clave_materia = p_materia;
  -- NO_CLASES
  SELECT NULL AS no_clases LIMIT 0;
  -- INSCRIP_REV
  SELECT clave_unica, clave_materia_insertar
  FROM inscripciones
  WHERE clave_ciclo_escolar = p_ciclo AND periodo = p_periodo AND clave_materia = p_materia AND clave_grupo = p_grupo;
  -- FALTAS
  SELECT NULL AS faltas LIMIT 0;
  -- NUM_EXAMENES
  SELECT clave_materia, numero_examenes FROM materias WHERE clave_materia = p_materia;
END //

-- Records the student once; replies 1 when recorded, 0 then 1 when already recorded, -1 then -1
-- on a failure.
DROP PROCEDURE IF EXISTS Inserta_Alumnos_Faltan_Calificaciones2 //
CREATE PROCEDURE Inserta_Alumnos_Faltan_Calificaciones2(IN p_clave INT, IN p_materia INT, IN p_grupo CHAR(3),
                                                        IN p_tipo_examen INT, IN p_publicada INT, IN p_ordinario INT)
BEGIN
  DECLARE EXIT HANDLER FOR SQLEXCEPTION BEGIN SELECT -1; SELECT -1; END;
  IF EXISTS (SELECT 1 FROM Alumnos_Faltan_Calificaciones
             WHERE clave_unica = p_clave AND clave_materia = p_materia AND clave_grupo = p_grupo
               AND tipo_examen = p_tipo_examen AND ordinario = p_ordinario) THEN
    SELECT 0;
    SELECT 1;
  ELSE
    INSERT INTO Alumnos_Faltan_Calificaciones (clave_unica, clave_materia, clave_grupo, tipo_examen, publicada, ordinario)
    VALUES (p_clave, p_materia, p_grupo, p_tipo_examen, p_publicada, p_ordinario);
    SELECT 1;
  END IF;
END //

-- Regularización, always in an ordinary term.
DROP PROCEDURE IF EXISTS Inserta_Alumnos_Faltan_Calificaciones //
CREATE PROCEDURE Inserta_Alumnos_Faltan_Calificaciones(IN p_clave INT, IN p_materia INT, IN p_grupo CHAR(2),
                                                       IN p_tipo_examen INT, IN p_publicada INT)
BEGIN
  CALL Inserta_Alumnos_Faltan_Calificaciones2(p_clave, p_materia, p_grupo, p_tipo_examen, p_publicada, 1);
END //

DROP PROCEDURE IF EXISTS Actualiza_Numero_Alumnos_Faltan_Calificaciones //
CREATE PROCEDURE Actualiza_Numero_Alumnos_Faltan_Calificaciones(IN p_ciclo CHAR(9), IN p_periodo CHAR(2), IN p_tipo_examen INT,
                                                                IN p_materia CHAR(5), IN p_grupo CHAR(3))
BEGIN
  UPDATE gruposExamenes g
  SET g.alumnos_faltan = (SELECT COUNT(*) FROM Alumnos_Faltan_Calificaciones a
                          WHERE a.clave_materia = g.CLAVE_MATERIA AND a.clave_grupo = g.clave_grupo AND a.tipo_examen = g.clave_tipo_examen)
  WHERE g.CLAVE_CICLO_ESCOLAR = p_ciclo AND g.PERIODO = p_periodo AND g.clave_tipo_examen = p_tipo_examen
    AND g.CLAVE_MATERIA = p_materia AND g.clave_grupo = p_grupo;
  SELECT 1;
END //

-- The term's exams with students recorded as missing: all when p_todos is 1, else those of the
-- exam type and term kind (regularización when p_regularizacion is 1); a single -1 when none.
DROP PROCEDURE IF EXISTS Regresa_Datos_Examenes_Calificaciones_Faltantes2 //
CREATE PROCEDURE Regresa_Datos_Examenes_Calificaciones_Faltantes2(IN p_ciclo CHAR(9), IN p_periodo CHAR(2), IN p_todos INT,
                                                                  IN p_regularizacion INT, IN p_tipo_examen INT, IN p_ordinario INT)
BEGIN
  DROP TEMPORARY TABLE IF EXISTS examenes_faltantes;
  CREATE TEMPORARY TABLE examenes_faltantes AS
    SELECT g.CLAVE_MATERIA AS clave_materia, g.clave_grupo, g.clave_tipo_examen AS tipo_examen, g.rpe_profesor, g.alumnos_faltan
    FROM gruposExamenes g
    WHERE g.CLAVE_CICLO_ESCOLAR = p_ciclo AND g.PERIODO = p_periodo
      AND (p_todos = 1 OR g.clave_tipo_examen = IF(p_regularizacion = 1, 7, p_tipo_examen))
      AND EXISTS (SELECT 1 FROM Alumnos_Faltan_Calificaciones a
                  WHERE a.clave_materia = g.CLAVE_MATERIA AND a.clave_grupo = g.clave_grupo AND a.tipo_examen = g.clave_tipo_examen
                    AND (p_todos = 1 OR p_regularizacion = 1 OR a.ordinario = p_ordinario));
  IF EXISTS (SELECT 1 FROM examenes_faltantes) THEN
    SELECT * FROM examenes_faltantes ORDER BY clave_materia, clave_grupo, tipo_examen, rpe_profesor;
  ELSE
    SELECT -1;
  END IF;
  DROP TEMPORARY TABLE examenes_faltantes;
END //

DELIMITER ;
