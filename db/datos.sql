-- Base rows the program needs to open its screen on a fresh database (after the schema files).
-- Session (App.config): usuario 1, sucursal 1. The one customer is cliente 2: `base.exe cliente 2`.
SET NAMES utf8mb4;

INSERT INTO empresa (id, nombre, condicion_iva) VALUES (1, 'EMPRESA', 'MONOTRIBUTO');
INSERT INTO sucursal (id, nro, nombre, empresa_id) VALUES (1, 1, 'CASA CENTRAL', 1);
INSERT INTO sector (id, nombre, sucursal_id) VALUES (1, 'VENTAS', 1);
INSERT INTO deposito (id, nombre, descripcion, sector_id, nro_deposito) VALUES (1, 'SALON', '', 1, 1), (2, 'RESERVADOS', '', 1, 2);

-- The user (a seller): entidad 1, usuario 1, its role, branch and depot.
INSERT INTO entidad (id, ApeyNom, iva) VALUES (1, 'VENDEDOR', 'CONSUMIDOR FINAL');
INSERT INTO usuario (id, entidad_id) VALUES (1, 1);
-- A seller must have PERMISOS=VENDEDOR and list the customer's categories in filtrar_categoria_cliente.
INSERT INTO rol (id, nombre, adicionales) VALUES (1, 'VENDEDOR', 'PERMISOS=VENDEDOR;filtrar_categoria_cliente=1');
INSERT INTO usuario_rol (id, usuario_id, rol_id) VALUES (1, 1, 1);
INSERT INTO usuario_sucursal (id, usuario_id, sucursal_id) VALUES (1, 1, 1);
INSERT INTO deposito_entidad (id, entidad_id, deposito_id) VALUES (1, 1, 1);

INSERT INTO moneda (id, nombre, simbolo, cotizacion) VALUES (1, 'PESOS', '$', 1);

-- Payment methods the code names, for customers' invoices and credit notes, enabled in the branch.
INSERT INTO forma_pago (id, nombre, tipo, aplicable, orden, moneda_id, cuenta_id, adicionales) VALUES
  (1, 'EFECTIVO', 'EFECTIVO', 'cliente', 1, 1, 1, 'COMPROBANTE=FACTURA,NOTA DE CREDITO;PERMISOS=VENDEDOR'),
  (2, 'CTA CTE', 'CTA CTE', 'cliente', 2, 1, 2, 'COMPROBANTE=FACTURA,NOTA DE CREDITO;PERMISOS=VENDEDOR'),
  (3, 'TARJETA', 'TARJETA', 'cliente', 3, 1, 3, 'COMPROBANTE=FACTURA,NOTA DE CREDITO;PERMISOS=VENDEDOR'),
  (4, 'CHEQUE TERCERO', 'CHEQUE TERCERO', 'cliente', 4, 1, 4, 'COMPROBANTE=FACTURA,NOTA DE CREDITO;PERMISOS=VENDEDOR'),
  (5, 'MERCADOPAGO QR', 'MERCADOPAGO QR', 'cliente', 5, 1, 1, 'COMPROBANTE=FACTURA;PERMISOS=VENDEDOR'),
  (6, 'PAGOTIC', 'PAGOTIC', 'cliente', 6, 1, 1, 'COMPROBANTE=FACTURA;PERMISOS=VENDEDOR'),
  -- Not offered: the payment that applies an advance of the other conciliation (NotaCreditoDeAnticipo).
  (7, 'ANTICIPO', 'ANTICIPO', '', 7, 1, 8, '');
INSERT INTO forma_pago_sucursal (forma_pago_id, sucursal_id) VALUES (1, 1), (2, 1), (3, 1), (4, 1), (5, 1), (6, 1);

INSERT INTO pto_vta (id, nro, nombre, sucursal_id, conciliado, tipos_fact_comprobantes) VALUES (1, 1, 'PUNTO DE VENTA 1', 1, 1, 'TIPO_FACTURA=FC');

-- The customer: entidad 2 = cliente 2, in category 1.
INSERT INTO entidad (id, ApeyNom, iva) VALUES (2, 'CONSUMIDOR FINAL', 'CONSUMIDOR FINAL');
INSERT INTO cliente (id, entidad_id) VALUES (2, 2);
INSERT INTO cliente_categoria (id, nombre) VALUES (1, 'MINORISTA');
INSERT INTO cliente_cliente_cat (id, cliente_id, cliente_cat_id) VALUES (1, 2, 1);

-- The accounts a sale is posted on: 1 cash, 2 customers' current accounts (classification 4), 3 cards,
-- 4 cheques, 5 sales, 6 VAT, 7 financing interest, 8 advances passed between conciliations; the parametros that name them.
INSERT INTO cuenta (id, cuenta_clasificacion_id) VALUES (1, 1), (2, 4), (3, 1), (4, 1), (5, 5), (6, 2), (7, 5), (8, 2);
INSERT INTO parametro (nombre, valor, descripcion) VALUES
  ('CUENTA CONTABLE VENTAS', '5', 'Id de la cuenta contable (tabla cuenta) para el asiento de las ventas'),
  ('CUENTA CONTABLE IVA DEBITO FISCAL', '6', 'Id de la cuenta contable (tabla cuenta) para el asiento de las ventas'),
  ('CUENTA CONTABLE INTERESES FINANCIACION', '7', 'Id de la cuenta contable (tabla cuenta) para el asiento de las ventas');
-- Units reserved by a pre-invoice move to depot 2 of the branch.
INSERT INTO parametro (nombre, valor, descripcion, sucursal_id) VALUES ('DEPOSITO RESERVADOS', '2', 'Deposito de los productos reservados por prefacturas', 1);
-- One card and one plan of one instalment for the company.
INSERT INTO tarjeta (id, nombre, cuenta_id) VALUES (1, 'VISA', 3);
INSERT INTO tarjeta_cobro (id, nombre, tarjeta_id) VALUES (1, 'VISA CREDITO', 1);
INSERT INTO planes_financiacion (empresa_id, cuota, interes) VALUES (1, 1, 0);
-- The states of a customer communication (a pre-invoice opens one INICIADA; dropping it leaves it FINALIZADA).
INSERT INTO comunicacion_estado (id, nombre) VALUES (1, 'INICIADA'), (2, 'FINALIZADA');
-- The services the screen adds by itself: the adjustment for a difference (parametro
-- SERVICIO_SALDO_VARIABLE_DIFERENCIA, default 1), the rounding (SERVICIO_REDONDEO, default 9) and refinancing.
INSERT INTO servicio (id, descripcion, tipo) VALUES (1, 'AJUSTE POR DIFERENCIA', ''), (9, 'AJUSTE POR REDONDEO', ''), (10, 'REFINANCIACION', 'REFINANCIACION');
