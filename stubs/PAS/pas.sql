-- Stand-in for the hospital PAS database that PTSPatientLookup reads over ODBC. The fixed SQL names
-- JAC.<table> and JAC_Super.<table>; in MariaDB those are the databases JAC and JAC_Super. The ODBC
-- connection (user pas, password pas, driver MariaDB Unicode) reads them, and writes the patients the
-- patient import brings (patient_basic, patient_hospital_no).
DROP DATABASE IF EXISTS JAC;
DROP DATABASE IF EXISTS JAC_Super;
CREATE DATABASE JAC CHARACTER SET utf8mb4;
CREATE DATABASE JAC_Super CHARACTER SET utf8mb4;

CREATE TABLE JAC.patient_basic (lnkpid INT PRIMARY KEY, nhs_no VARCHAR(10) NOT NULL DEFAULT '', title VARCHAR(10), forenames VARCHAR(50),
  surname VARCHAR(50), sex CHAR(1), dob DATE, address VARCHAR(200), mobile VARCHAR(20), email VARCHAR(100));
CREATE TABLE JAC.patient_hospital_no (lnkphn VARCHAR(20) PRIMARY KEY, lnkpid INT NOT NULL);
CREATE TABLE JAC.ward (lnklrb INT PRIMARY KEY, code VARCHAR(10) NOT NULL, name VARCHAR(50));
CREATE TABLE JAC.supplier_basic_common (supplier_name VARCHAR(100), address_1 VARCHAR(100), address_2 VARCHAR(100), address_3 VARCHAR(100), postcode VARCHAR(10));
CREATE TABLE JAC_Super.x_active_inpatients (lnkpid INT PRIMARY KEY, lnklrb INT NOT NULL, ward VARCHAR(50));

INSERT INTO JAC.patient_basic VALUES
(1,'9434765919','MRS','Alice','Archer','F','1950-04-12','1 Mill Lane, Testington, TE1 1AA','07700900001','alice.archer@mail.example'),
(2,'9434765870','MR','Brian','Baker','M','1962-09-30','2 Church Road, Testington, TE1 2BB','07700900002',NULL),
(3,'9434765862','MS','Carol','Cooper','F','1988-01-05','3 High Street, Testington, TE1 3CC','01632960003',NULL),
(4,'','MR','Derek','Dyer','M','1975-07-21','4 Station Road, Testington, TE1 4DD',NULL,NULL);
INSERT INTO JAC.patient_hospital_no VALUES ('H100001',1),('H100002',2),('H100003',3),('H100004',4),('H200002',2);
INSERT INTO JAC.ward VALUES (10,'WA','Ward A'),(20,'WB','Ward B');
INSERT INTO JAC_Super.x_active_inpatients VALUES (1,10,'Ward A'),(2,10,'Ward A'),(4,20,'Ward B');
INSERT INTO JAC.supplier_basic_common VALUES
('Acme Supplies','47 Acacia Avenue','Testington',NULL,'TE5 7NG'),
('Medical Products','1 Testington Road','Testington','Testershire','TE5 7NG');

CREATE USER IF NOT EXISTS 'pas'@'localhost' IDENTIFIED BY 'pas';
CREATE USER IF NOT EXISTS 'pas'@'127.0.0.1' IDENTIFIED BY 'pas';
GRANT SELECT ON JAC.* TO 'pas'@'localhost';
GRANT SELECT ON JAC.* TO 'pas'@'127.0.0.1';
GRANT SELECT ON JAC_Super.* TO 'pas'@'localhost';
GRANT SELECT ON JAC_Super.* TO 'pas'@'127.0.0.1';
GRANT INSERT, UPDATE ON JAC.patient_basic TO 'pas'@'localhost';
GRANT INSERT, UPDATE ON JAC.patient_basic TO 'pas'@'127.0.0.1';
GRANT INSERT, UPDATE ON JAC.patient_hospital_no TO 'pas'@'localhost';
GRANT INSERT, UPDATE ON JAC.patient_hospital_no TO 'pas'@'127.0.0.1';
