INSERT INTO AS_ResidentialStatus VALUES (1, 'Resident');
INSERT INTO AS_ResidentialStatus VALUES (2, 'Non-Resident');
