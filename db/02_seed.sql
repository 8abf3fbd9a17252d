-- Seed rows: drop-down lookups, users (managed outside the library), reminders, import errors.

INSERT INTO LOOKUPS (TYPE, CODE, DESCRIPTION) VALUES
  ('STATUS', 'OP', 'Open'), ('STATUS', 'CA', 'Cancelled'), ('STATUS', 'CL', 'Closed'),
  ('REASONS', 'NE', 'Not eligible'), ('REASONS', 'WD', 'Withdrawn by client'), ('REASONS', 'DE', 'Deceased'),
  ('HA', '1', 'North Housing Association'), ('HA', '2', 'South Housing Association'),
  ('TA', '1', 'Technical Assessor One'), ('TA', '2', 'Technical Assessor Two'),
  ('STAGES', 'REF', 'Referral'), ('STAGES', 'CONT', 'Contacted'), ('STAGES', 'APPL', 'Application'),
  ('STAGES', 'APPR', 'Approved'), ('STAGES', 'SL21', 'SL21 issued'), ('STAGES', 'SITE', 'On site'),
  ('STAGES', 'COS', 'Certificate of satisfaction'), ('STAGES', 'COMP', 'Completed'),
  ('QUARTERS', 'Q1', 'April to June'), ('QUARTERS', 'Q2', 'July to September'),
  ('QUARTERS', 'Q3', 'October to December'), ('QUARTERS', 'Q4', 'January to March'),
  ('ETHNICITY', 'WB', 'White British'), ('ETHNICITY', 'AS', 'Asian'), ('ETHNICITY', 'BL', 'Black'),
  ('RELIGION', 'CH', 'Christian'), ('RELIGION', 'MU', 'Muslim'), ('RELIGION', 'NO', 'None'),
  ('PROPERTYTYPE', 'HO', 'House'), ('PROPERTYTYPE', 'FL', 'Flat'), ('PROPERTYTYPE', 'BU', 'Bungalow'),
  ('TENURE', 'OO', 'Owner occupier'), ('TENURE', 'PR', 'Private rented'),
  ('TITLE', 'MR', 'Mr'), ('TITLE', 'MS', 'Ms'), ('TITLE', 'DR', 'Dr'),
  ('MARITALSTATUS', 'SI', 'Single'), ('MARITALSTATUS', 'MA', 'Married'), ('MARITALSTATUS', 'WI', 'Widowed'),
  ('LOCATIONS', 'NO', 'North'), ('LOCATIONS', 'SO', 'South'), ('LOCATIONS', 'CE', 'Centre'),
  ('WARRANTY', 'W1', 'One year'), ('WARRANTY', 'W5', 'Five years'),
  ('PROFESSIONS', 'AR', 'Architect'), ('PROFESSIONS', 'OT', 'Occupational therapist'),
  ('PROFESSIONS', 'SU', 'Surveyor');

INSERT INTO USERS (USERID, LOGIN, NAME, ACCESSGROUP) VALUES
  (1, 'admin', 'Administrator', 'AD'),
  (2, 'advisor1', 'First Advisor', 'AV'),
  (3, 'advisor2', 'Second Advisor', 'AV');

INSERT INTO REMINDERS (REMINDERID, NAME, DESCRIPTION, DEPENDSONGT, THRESHOLD, TTTRBRT) VALUES
  (1, 'VISIT', 'Visit the client', '0', 28, 7),
  (2, 'APPLICATION', 'Application approved', '1', 90, 14),
  (3, 'SL21', 'SL21 issued', '0', 60, 7),
  (4, 'COMPLETION', 'Works completed', '1', 180, 14),
  (5, 'LAND', 'Land registry consent received', '0', 30, 7),
  (6, 'MORTGAGE', 'Mortgage consent received', '0', 30, 7),
  (7, 'SL20', 'SL20 received', '0', 30, 7),
  (8, 'ARCHSPEC', 'Architect specification received', '0', 21, 7),
  (9, 'ARCHWD', 'Architect working drawings received', '0', 28, 7),
  (10, 'PROOF', 'Proof of title received', '0', 14, 3);

INSERT INTO IMPORT_ERRORS (ERRORID, DESCRIPTION) VALUES
  (1, 'Case not found'),
  (2, 'Case not in the user''s grant offices'),
  (3, 'Invalid date');
