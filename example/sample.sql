-- The rows the example needs: registration REG001 at LOC1 started now, two herbs and their stock.
INSERT INTO registration (reg_id, location_id, reg_start_time) VALUES ('REG001', 'LOC1', NOW());
INSERT INTO herb (herb_id, herb_name_tc, herb_name_sc, herb_name_en_lt, herb_name_en_py, herb_brand_tc, herb_brand_sc, herb_brand_en,
  herb_brand_long, herb_pres_unit_tc, herb_pres_unit_sc, herb_pres_unit_en, herb_type, herb_ratio, herb_safe_val) VALUES
  ('H001', '黃芪', '黄芪', 'Radix Astragali', 'Huangqi', '農本方', '农本方', 'Nong''s', '農本方濃縮中藥', '克(濃)', '克(浓)', 'g(Conc.)', 1, 5, 6),
  ('H002', '當歸', '当归', 'Radix Angelicae Sinensis', 'Danggui', '農本方', '农本方', 'Nong''s', '農本方濃縮中藥', '克(濃)', '克(浓)', 'g(Conc.)', 1, 5, 6);
INSERT INTO current_stock (herb_id, location_id, currentStk_herb_stk) VALUES ('H001', 'LOC1', 500), ('H002', 'LOC1', 300);
