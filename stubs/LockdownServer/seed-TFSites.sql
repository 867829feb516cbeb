INSERT INTO Sites (SiteID, Name, Code, IsActive) VALUES (1, 'Main Facility', 'MAIN', 1);
