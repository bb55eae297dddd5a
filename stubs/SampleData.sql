-- Sample course database for the SQL Server stand-in (stubs/SqlServer): the smallest data that
-- shows every job of Compiler8x. Load it into a SQLite file made from src/Schema.sql:
--   sqlite3 data/exammaker.db < src/Schema.sql && sqlite3 data/exammaker.db < stubs/SampleData.sql
-- Product 030 lists course 1, then a NULL, then course 2, which is therefore not read. Course 1 is
-- offered to the simulator in Alabama (locality 10, rows 1 and 2; row 2 is the newest) and Texas
-- (locality 20, row 3); Utah (row 4) is not offered. Product 070, not asked for in the examples,
-- lists course 1, then course 77, which has no P_LocalizedCourse row and is dropped. Product 080
-- lists course 1 and course 3, both offered in Alabama (course 3 in row 6).
-- Alabama's tree ends inside a question group at depth 3; Texas's starts with a question at depth
-- 2 under its depth-1 topic, and ends with a group at depth 3 followed by a topic at depth 1 and
-- a question at depth 2.

INSERT INTO P_Product (Code, Name, CourseId01, CourseId02, CourseId03) VALUES ('030', 'Real Estate', 1, NULL, 2);
INSERT INTO P_Product (Code, Name, CourseId01, CourseId02) VALUES ('070', 'Insurance', 1, 77);
INSERT INTO P_Product (Code, Name, CourseId01, CourseId02) VALUES ('080', 'Real Estate Plus', 1, 3);

-- Columns in the order of src/Schema.sql: Id, CourseId, LocalityId, names, TargetSimulator,
-- NativeSpanishSimulationAvailable, then the SYE, SBT, OCD, ABQ and CTQ settings.
INSERT INTO P_LocalizedCourse VALUES (1, 1, 10, 'Alabama', 'Alabama', 'Real Estate Principles', 'Principios de Bienes Raíces', 1, 1, 1, 1, 50, 120, 75, 70, 0, 1, 2.5, 1, 1, 1, 25, 1, 1, 0, 70, 1, 70, 85, 70, 1, 1, 1, 0, 1, 2, 1, 3, 1, 70, 0, 2, 40, 60, 1, 70, 1, 1, 0, 0, 70, 0, 3, 30, 45, 0, 70, 0, 0, 0);
INSERT INTO P_LocalizedCourse VALUES (2, 1, 10, 'Alabama', 'Alabama', 'Real Estate Principles', 'Principios de Bienes Raíces', 1, 1, 1, 1, 100, 120, 75, 70, 0, 1, 2.5, 1, 1, 1, 25, 1, 1, 0, 70, 1, 70, 85, 70, 1, 1, 1, 0, 1, 2, 1, 3, 1, 70, 0, 2, 40, 60, 1, 70, 1, 1, 0, 0, 70, 0, 3, 30, 45, 0, 70, 0, 0, 0);
INSERT INTO P_LocalizedCourse VALUES (3, 1, 20, 'Texas', 'Tejas', 'Real Estate Principles', 'Principios de Bienes Raíces', 1, 1, 1, 1, 80, 120, 75, NULL, 0, 1, 2.5, 1, 1, 1, 25, 1, 1, 0, NULL, 1, NULL, 85, NULL, 1, 1, 1, 0, 1, 2, 1, 3, 1, NULL, 0, 2, 40, 60, 1, NULL, 1, 1, 0, 0, NULL, 0, 3, 30, 45, 0, NULL, 0, 0, 0);
INSERT INTO P_LocalizedCourse VALUES (4, 1, 30, 'Utah', 'Utah', 'Real Estate Principles', 'Principios de Bienes Raíces', 0, 1, 1, 1, 60, 120, 75, 70, 0, 1, 2.5, 1, 1, 1, 25, 1, 1, 0, 70, 1, 70, 85, 70, 1, 1, 1, 0, 1, 2, 1, 3, 1, 70, 0, 2, 40, 60, 1, 70, 1, 1, 0, 0, 70, 0, 3, 30, 45, 0, 70, 0, 0, 0);
INSERT INTO P_LocalizedCourse VALUES (5, 2, 40, 'Ohio', 'Ohio', 'Real Estate Principles', 'Principios de Bienes Raíces', 1, 1, 1, 1, 60, 120, 75, 70, 0, 1, 2.5, 1, 1, 1, 25, 1, 1, 0, 70, 1, 70, 85, 70, 1, 1, 1, 0, 1, 2, 1, 3, 1, 70, 0, 2, 40, 60, 1, 70, 1, 1, 0, 0, 70, 0, 3, 30, 45, 0, 70, 0, 0, 0);
INSERT INTO P_LocalizedCourse VALUES (6, 3, 10, 'Alabama', 'Alabama', 'Real Estate Practice', 'Práctica de Bienes Raíces', 1, 1, 1, 1, 60, 120, 75, 70, 0, 1, 2.5, 1, 1, 1, 25, 1, 1, 0, 70, 1, 70, 85, 70, 1, 1, 1, 0, 1, 2, 1, 3, 1, 70, 0, 2, 40, 60, 1, 70, 1, 1, 0, 0, 70, 0, 3, 30, 45, 0, 70, 0, 0, 0);

-- Alabama (row 2).
INSERT INTO P_Node VALUES (101, 2, 'Topic 101', 'Topic 101 (es)', 'Topic', 'P_Topic', 10, 1);
INSERT INTO P_Topic VALUES (101, 2, 10.5, 1.25);
INSERT INTO P_Node VALUES (102, 2, 'Topic 102', 'Topic 102 (es)', 'Topic', 'P_Topic', 20, 2);
INSERT INTO P_Topic VALUES (102, 2, 20.5, 2.25);
INSERT INTO P_Node VALUES (103, 2, 'Node 103', 'Node 103 (es)', 'Block', 'P_Block', 30, 3);
INSERT INTO P_Block VALUES (103, 2, '<p>Block 103</p>', '<p>Block 103 (es)</p>');
INSERT INTO P_Node VALUES (104, 2, 'Node 104', 'Node 104 (es)', 'TorleTo Bullet List', 'P_fxBulletList', 40, 3);
INSERT INTO P_fxBulletList VALUES (104, 2, 3, 1, 2, 'Title', 'Título', 0, 0, 'Item 1', 'Item 2', '', '', '', '', '', '', '', '', 'Elemento 1', 'Elemento 2', '', '', '', '', '', '', '', '', 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0, 0, 0, 1000, 2000, 3000, 4000, 5000, 6000, 7000, 8000, 9000, 10000, 1500, 3000, 4500, 6000, 7500, 9000, 10500, 12000, 13500, 15000, 'English narration', 'Narración', X'49443303454E0268', X'4944330345530268');
INSERT INTO P_Node VALUES (105, 2, 'Node 105', 'Node 105 (es)', 'Example', 'P_Block', 50, 3);
INSERT INTO P_Block VALUES (105, 2, '<p>Example 105</p>', '<p>Example 105 (es)</p>');
INSERT INTO P_Node VALUES (106, 2, 'Node 106', 'Node 106 (es)', 'Flash Movie', 'P_FlashMovie', 60, 3);
INSERT INTO P_FlashMovie VALUES (106, 2, 4, 'Movie 106', 'Película 106', 'About 106', 'Acerca de 106', 1);
INSERT INTO P_Node VALUES (107, 2, 'Node 107', 'Node 107 (es)', 'Final Exam Question', 'P_Question', 70, 3);
INSERT INTO P_Question VALUES (107, 2, 2, 'Question 107?', 'English answer 1', 'English answer 2', 'English answer 3', 'English answer 4', '', '', '', 'Because.', 'Question 107? (es)', 'Spanish answer 1', 'Spanish answer 2', 'Spanish answer 3', 'Spanish answer 4', '', '', '', 'Porque.', 2, 1, 0);
INSERT INTO P_Node VALUES (108, 2, 'Node 108', 'Node 108 (es)', 'Bonus Question', 'P_Question', 80, 3);
INSERT INTO P_Question VALUES (108, 2, 3, 'Question 108?', 'English answer 1', 'English answer 2', 'English answer 3', 'English answer 4', '', '', '', 'Because.', 'Question 108? (es)', 'Spanish answer 1', 'Spanish answer 2', 'Spanish answer 3', 'Spanish answer 4', '', '', '', 'Porque.', 2, 1, 0);
INSERT INTO P_Node VALUES (109, 2, 'Node 109', 'Node 109 (es)', 'Certificate Question', 'P_Question', 90, 3);
INSERT INTO P_Question VALUES (109, 2, 4, 'Question 109?', 'English answer 1', 'English answer 2', 'English answer 3', 'English answer 4', '', '', '', 'Because.', 'Question 109? (es)', 'Spanish answer 1', 'Spanish answer 2', 'Spanish answer 3', 'Spanish answer 4', '', '', '', 'Porque.', 2, 1, 0);
INSERT INTO P_Node VALUES (110, 2, 'Group 110', 'Group 110 (es)', 'Question Group', 'P_QuestionGroup', 100, 3);
INSERT INTO P_QuestionGroup VALUES (110, 2);
INSERT INTO P_Node VALUES (111, 2, 'Node 111', 'Node 111 (es)', 'Electronic Question', 'P_Question', 110, 4);
INSERT INTO P_Question VALUES (111, 2, 1, 'Question 111?', 'English answer 1', 'English answer 2', 'English answer 3', 'English answer 4', '', '', '', 'Because.', 'Question 111? (es)', 'Spanish answer 1', 'Spanish answer 2', 'Spanish answer 3', 'Spanish answer 4', '', '', '', 'Porque.', 2, 1, 0);
INSERT INTO P_Node VALUES (112, 2, 'Node 112', 'Node 112 (es)', 'Electronic Question', 'P_Question', 120, 4);
INSERT INTO P_Question VALUES (112, 2, 1, 'Question 112?', 'English answer 1', 'English answer 2', 'English answer 3', 'English answer 4', '', '', '', 'Because.', 'Question 112? (es)', 'Spanish answer 1', 'Spanish answer 2', 'Spanish answer 3', 'Spanish answer 4', '', '', '', 'Porque.', 2, 1, 0);

INSERT INTO P_Graphic VALUES (301, 2, X'89504E470D0A1A0A0000000D4948445200000001000000010802000000907753DE0000000C49444154789C63F8CFC0000003010100C9FE92EF0000000049454E44AE426082', 'image/x-png');
INSERT INTO P_Graphic VALUES (302, 2, X'424D460000000000000036000000280000000200000002000000010018000000000010000000130B0000130B000000000000000000000000FF00FF000000FF0000FFFFFF0000', 'image/bmp');

-- Texas (row 3).
INSERT INTO P_Node VALUES (201, 3, 'Topic 201', 'Topic 201 (es)', 'Topic', 'P_Topic', 10, 1);
INSERT INTO P_Topic VALUES (201, 3, 10.5, 1.25);
INSERT INTO P_Node VALUES (202, 3, 'Node 202', 'Node 202 (es)', 'Electronic Question', 'P_Question', 20, 2);
INSERT INTO P_Question VALUES (202, 3, 1, 'Question 202?', 'English answer 1', 'English answer 2', 'English answer 3', 'English answer 4', '', '', '', 'Because.', 'Question 202? (es)', 'Spanish answer 1', 'Spanish answer 2', 'Spanish answer 3', 'Spanish answer 4', '', '', '', 'Porque.', 2, 1, 0);
INSERT INTO P_Node VALUES (203, 3, 'Topic 203', 'Topic 203 (es)', 'Topic', 'P_Topic', 30, 2);
INSERT INTO P_Topic VALUES (203, 3, 20.5, 2.25);
INSERT INTO P_Node VALUES (204, 3, 'Group 204', 'Group 204 (es)', 'Question Group', 'P_QuestionGroup', 40, 3);
INSERT INTO P_QuestionGroup VALUES (204, 3);
INSERT INTO P_Node VALUES (205, 3, 'Node 205', 'Node 205 (es)', 'Electronic Question', 'P_Question', 50, 4);
INSERT INTO P_Question VALUES (205, 3, 1, 'Question 205?', 'English answer 1', 'English answer 2', 'English answer 3', 'English answer 4', '', '', '', 'Because.', 'Question 205? (es)', 'Spanish answer 1', 'Spanish answer 2', 'Spanish answer 3', 'Spanish answer 4', '', '', '', 'Porque.', 2, 1, 0);
INSERT INTO P_Node VALUES (206, 3, 'Node 206', 'Node 206 (es)', 'Block', 'P_Block', 60, 3);
INSERT INTO P_Block VALUES (206, 3, '<p>Block 206</p>', '<p>Block 206 (es)</p>');
INSERT INTO P_Node VALUES (207, 3, 'Node 207', 'Node 207 (es)', 'TorleTo Bullet List', 'P_fxBulletList', 70, 3);
INSERT INTO P_fxBulletList VALUES (207, 3, 3, 1, 2, 'Title', 'Título', 0, 0, 'Item 1', 'Item 2', '', '', '', '', '', '', '', '', 'Elemento 1', 'Elemento 2', '', '', '', '', '', '', '', '', 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0, 0, 0, 1000, 2000, 3000, 4000, 5000, 6000, 7000, 8000, 9000, 10000, 1500, 3000, 4500, 6000, 7500, 9000, 10500, 12000, 13500, 15000, 'English narration', 'Narración', X'49443303454E03CF', X'49443303455303CF');
INSERT INTO P_Node VALUES (208, 3, 'Node 208', 'Node 208 (es)', 'Example', 'P_Block', 80, 3);
INSERT INTO P_Block VALUES (208, 3, '<p>Example 208</p>', '<p>Example 208 (es)</p>');
INSERT INTO P_Node VALUES (209, 3, 'Node 209', 'Node 209 (es)', 'Flash Movie', 'P_FlashMovie', 90, 3);
INSERT INTO P_FlashMovie VALUES (209, 3, 4, 'Movie 209', 'Película 209', 'About 209', 'Acerca de 209', 1);
INSERT INTO P_Node VALUES (210, 3, 'Node 210', 'Node 210 (es)', 'Final Exam Question', 'P_Question', 100, 3);
INSERT INTO P_Question VALUES (210, 3, 2, 'Question 210?', 'English answer 1', 'English answer 2', 'English answer 3', 'English answer 4', '', '', '', 'Because.', 'Question 210? (es)', 'Spanish answer 1', 'Spanish answer 2', 'Spanish answer 3', 'Spanish answer 4', '', '', '', 'Porque.', 2, 1, 0);
INSERT INTO P_Node VALUES (211, 3, 'Node 211', 'Node 211 (es)', 'Bonus Question', 'P_Question', 110, 3);
INSERT INTO P_Question VALUES (211, 3, 3, 'Question 211?', 'English answer 1', 'English answer 2', 'English answer 3', 'English answer 4', '', '', '', 'Because.', 'Question 211? (es)', 'Spanish answer 1', 'Spanish answer 2', 'Spanish answer 3', 'Spanish answer 4', '', '', '', 'Porque.', 2, 1, 0);
INSERT INTO P_Node VALUES (212, 3, 'Node 212', 'Node 212 (es)', 'Certificate Question', 'P_Question', 120, 3);
INSERT INTO P_Question VALUES (212, 3, 4, 'Question 212?', 'English answer 1', 'English answer 2', 'English answer 3', 'English answer 4', '', '', '', 'Because.', 'Question 212? (es)', 'Spanish answer 1', 'Spanish answer 2', 'Spanish answer 3', 'Spanish answer 4', '', '', '', 'Porque.', 2, 1, 0);
INSERT INTO P_Node VALUES (213, 3, 'Group 213', 'Group 213 (es)', 'Question Group', 'P_QuestionGroup', 130, 3);
INSERT INTO P_QuestionGroup VALUES (213, 3);
INSERT INTO P_Node VALUES (214, 3, 'Node 214', 'Node 214 (es)', 'Electronic Question', 'P_Question', 140, 4);
INSERT INTO P_Question VALUES (214, 3, 1, 'Question 214?', 'English answer 1', 'English answer 2', 'English answer 3', 'English answer 4', '', '', '', 'Because.', 'Question 214? (es)', 'Spanish answer 1', 'Spanish answer 2', 'Spanish answer 3', 'Spanish answer 4', '', '', '', 'Porque.', 2, 1, 0);
INSERT INTO P_Node VALUES (215, 3, 'Topic 215', 'Topic 215 (es)', 'Topic', 'P_Topic', 150, 1);
INSERT INTO P_Topic VALUES (215, 3, 30.5, 3.25);
INSERT INTO P_Node VALUES (216, 3, 'Node 216', 'Node 216 (es)', 'Electronic Question', 'P_Question', 160, 2);
INSERT INTO P_Question VALUES (216, 3, 1, 'Question 216?', 'English answer 1', 'English answer 2', 'English answer 3', 'English answer 4', '', '', '', 'Because.', 'Question 216? (es)', 'Spanish answer 1', 'Spanish answer 2', 'Spanish answer 3', 'Spanish answer 4', '', '', '', 'Porque.', 2, 1, 0);

-- Course 2 (row 5), listed after product 030's NULL course column.
INSERT INTO P_Node VALUES (501, 5, 'Topic 501', 'Topic 501 (es)', 'Topic', 'P_Topic', 10, 1);
INSERT INTO P_Topic VALUES (501, 5, 10.5, 1.25);

-- Course 3 in Alabama (row 6), listed by product 080 after course 1.
INSERT INTO P_Node VALUES (601, 6, 'Topic 601', 'Topic 601 (es)', 'Topic', 'P_Topic', 10, 1);
INSERT INTO P_Topic VALUES (601, 6, 10.5, 1.25);
