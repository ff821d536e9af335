-- Fills the demonstration database (Dados/Demonstracao.db) after the empty schema of the sales
-- database (001's Services/BancoVendas.sql, what BancoServices.CriaBancoSeNaoExistir runs):
--   sqlite3 Demonstracao.db < ../001_CyrerenIntegrador/src/Services/BancoVendas.sql && sqlite3 Demonstracao.db < DadosDemonstracao.sql
-- Invented sales of 24 months; VendaProduto holds exactly 21094 rows (the demo tamper check).
INSERT INTO Filial(ID, Nome) VALUES (1, 'Matriz'), (2, 'Filial Sul'), (3, 'Filial Norte');
INSERT INTO Estado(ID, Nome) VALUES (1, 'SP'), (2, 'RJ'), (3, 'MG'), (4, 'PR'), (5, 'RS');
INSERT INTO Cidade(ID, Nome, EstadoID) VALUES
  (1, 'São Paulo', 1), (2, 'Campinas', 1), (3, 'Santos', 1), (4, 'Rio de Janeiro', 2), (5, 'Niterói', 2),
  (6, 'Belo Horizonte', 3), (7, 'Uberlândia', 3), (8, 'Curitiba', 4), (9, 'Londrina', 4),
  (10, 'Porto Alegre', 5), (11, 'Caxias do Sul', 5), (12, 'Pelotas', 5);
INSERT INTO Regiao(ID, Nome) VALUES (1, 'Sudeste'), (2, 'Sul'), (3, 'Capital'), (4, 'Interior');
INSERT INTO Gerente(ID, Nome) VALUES (1, 'Ana Souza'), (2, 'Bruno Lima'), (3, 'Carla Dias');
INSERT INTO Representante(ID, Nome) VALUES (1, 'Diego Alves'), (2, 'Elisa Rocha'), (3, 'Fábio Nunes'), (4, 'Gabriela Reis'),
  (5, 'Heitor Melo'), (6, 'Íris Castro'), (7, 'João Pires'), (8, 'Karen Lopes');
INSERT INTO Canal(ID, Nome) VALUES (1, 'Varejo'), (2, 'Atacado'), (3, 'Internet');
INSERT INTO Segmento(ID, Nome) VALUES (1, 'Supermercados'), (2, 'Farmácias'), (3, 'Lojas de conveniência'), (4, 'Distribuidores');
INSERT INTO Coringa(ID, Nome) VALUES (1, 'Campanha A'), (2, 'Campanha B');
INSERT INTO Marca(ID, Nome) VALUES (1, 'Aurora'), (2, 'Boreal'), (3, 'Cometa'), (4, 'Delta');
INSERT INTO Linha(ID, Nome) VALUES (1, 'Alimentos'), (2, 'Bebidas'), (3, 'Limpeza');
INSERT INTO Grupo(ID, Nome) VALUES (1, 'Grãos'), (2, 'Sucos'), (3, 'Refrigerantes'), (4, 'Detergentes'), (5, 'Desinfetantes');
INSERT INTO Subgrupo(ID, Nome) VALUES (1, 'Arroz'), (2, 'Feijão'), (3, 'Suco integral'), (4, 'Néctar'), (5, 'Cola'),
  (6, 'Guaraná'), (7, 'Lava-louças'), (8, 'Multiuso');
WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 40)
INSERT INTO Produto(ID, Nome, GrupoID, LinhaID, MarcaID, SubgrupoID)
SELECT i, 'Produto ' || printf('%02d', i), (i - 1) % 5 + 1,
       CASE (i - 1) % 5 WHEN 0 THEN 1 WHEN 1 THEN 2 WHEN 2 THEN 2 ELSE 3 END,
       (i - 1) % 4 + 1, CASE (i - 1) % 5 WHEN 0 THEN 1 + i % 2 WHEN 1 THEN 3 + i % 2 WHEN 2 THEN 5 + i % 2 WHEN 3 THEN 7 ELSE 8 END
FROM n;
WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 150)
INSERT INTO Cliente(ID, Nome, CnpjInicio, CnpjTotal, CidadeID)
SELECT i, 'Cliente ' || printf('%03d', i), printf('%09d', 10000000 + i * 37), printf('%09d', 10000000 + i * 37) || printf('%04d', i % 3 + 1),
       (i * 7) % 12 + 1
FROM n;
WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 7032)
INSERT INTO Venda(ID, FilialID, RegiaoID, GerenteID, RepresentanteID, CanalID, SegmentoID, ClienteID, CoringaID, Emissao, Nota)
SELECT i, i % 3 + 1, (i * 3) % 4 + 1, (i * 5) % 3 + 1, (i * 11) % 8 + 1, (i * 13) % 3 + 1, (i * 17) % 4 + 1,
       (i * 7919) % 150 + 1, i % 2 + 1, date('2025-01-01', '+' || ((i - 1) * 699 / 7032) || ' days'), printf('%06d', i)
FROM n;
WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 21094)
INSERT INTO VendaProduto(ID, VendaID, ProdutoID, Quantidade, Litros, Quilos, Metros, Valor, Rentabilidade)
SELECT i, (i - 1) / 3 + 1, (i * 7 + (i / 3) * 13) % 40 + 1, q, q * 1.5, q * 2.0, 0, q * (12.5 + (i * 31) % 40), q * (2.0 + (i * 17) % 9)
FROM (SELECT i, (i * 37) % 20 + 1 AS q FROM n);
