-- Text fields hold at most 255 characters, as in Access.
CREATE TABLE candidate (
  c_id INTEGER PRIMARY KEY AUTOINCREMENT,
  candidate_id TEXT,
  candidate_name TEXT CHECK (length(candidate_name) <= 255),
  candidate_party TEXT CHECK (length(candidate_party) <= 255),
  candidate_info TEXT,
  candidate_img_ext TEXT
);
