-- The tests' own error texts, in English and one other language.
DELETE FROM fsLanguage WHERE Type = 'Error';
INSERT INTO fsLanguage (Type, Language, Code, Description) VALUES
    ('Error', 'ENG', 1001, 'Customer not found'),
    ('Error', 'FRA', 1001, 'Client introuvable'),
    ('Error', 'ENG', 1002, 'Order is closed'),
    ('Error', 'FRA', 1002, 'La commande est close');
