CREATE TABLE candidate (
  c_id INTEGER PRIMARY KEY AUTOINCREMENT,
  candidate_id TEXT,
  candidate_name TEXT,
  candidate_party TEXT,
  candidate_info TEXT,
  candidate_img_ext TEXT
);
