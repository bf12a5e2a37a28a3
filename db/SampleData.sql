-- Sample nodes for the start command: two freezer devices of four nodes each (the device node,
-- then +1, +2 and the door switch +3) and four UPS battery nodes. start.sh adds readings inside
-- each page's default range at the moment of start.
INSERT INTO Nodesettings (NodeID, DeviceID, Description, Units, [Precision], NodeDetail, NodeConfigDetail, MinValue, MaxValue, LCL_Tripped, UCL_Tripped, Error) VALUES
 (1, 1, 'Freezer A', 'A', 1, 'ANALOG', 'EnableVerify=False', 0, 20, 0, 0, 0),
 (2, 1, 'Freezer A high stage', 'A', 1, 'ANALOG', '', 0, 20, 0, 0, 0),
 (3, 1, 'Freezer A temperature', 'C', 1, 'ANALOG', '', -90, 0, 0, 0, 0),
 (4, 1, 'Freezer A door', '', 0, 'BINARY-O/C', '', 0, 1, 0, 0, 0),
 (5, 5, 'Freezer B', 'A', 2, 'ANALOG', '', 0, 20, 1, 0, 0),
 (6, 5, 'Freezer B high stage', 'A', 2, 'ANALOG', '', 0, 20, 0, 0, 0),
 (7, 5, 'Freezer B temperature', 'C', 2, 'ANALOG', '', -90, 0, 0, 0, 0),
 (8, 5, 'Freezer B door', '', 0, 'BINARY-T/F', '', 0, 1, 0, 0, 0),
 (20, 0, 'B1_S1_BAT1', 'V', 2, 'ANALOG', '', 0, 15, 0, 1, 0),
 (21, 0, 'B1_S1_BAT2', 'V', 2, 'ANALOG', '', 0, 15, 0, 0, 0),
 (22, 0, 'B1_S2_BAT1', 'V', 2, 'ANALOG', '', 0, 15, 0, 0, 0),
 (23, 0, 'B2_S1_BAT1', 'V', 2, 'ANALOG', '', 0, 15, 0, 0, 0);
