-- Ana with one unfinished task; Bruno with two unfinished and one finished; Caio with one unfinished
-- but no directory record in VB_Usuarios_Azure, so no address and no mail.
INSERT INTO VB_Planner_Plans VALUES ('p1', 'Plano A'), ('p2', 'Plano B');
INSERT INTO VB_Planner_Buckets VALUES ('b1', 'Compras'), ('b2', 'Vendas');
INSERT INTO VB_Usuarios_Azure VALUES ('u1', 'ana@company.example'), ('u2', 'bruno@company.example');
INSERT INTO VB_Planner_Tasks VALUES
    ('t1', 'p1', 'b1', 'Revisar contrato', 'u1', 'Ana Lima', 'Carla', 5, '2026-11-02 09:30:00', NULL, '2026-11-20 00:00:00', NULL),
    ('t2', 'p2', 'b1', 'Custo < 10 & margem', 'u2', 'Bruno Reis', 'Carla', 1, '2026-11-03 10:00:00', '2026-11-04 08:00:00', NULL, NULL),
    ('t3', 'p1', 'b2', 'Fechar caixa', 'u2', 'Bruno Reis', 'Ana Lima', 3, '2026-11-05 11:00:00', NULL, NULL, NULL),
    ('t4', 'p1', 'b1', 'Tarefa pronta', 'u2', 'Bruno Reis', 'Carla', 5, '2026-11-01 08:00:00', NULL, NULL, '2026-11-06 17:00:00'),
    ('t5', 'p1', 'b1', 'Sem cadastro', 'u3', 'Caio Souza', 'Carla', 5, '2026-11-07 09:00:00', NULL, NULL, NULL);
