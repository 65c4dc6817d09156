-- Schema of the erp database: one table per entity class (table = class name, column = property name).
-- Entity tables of modEntities, part 1 (cheque .. forma_pago_sucursal).

CREATE TABLE cheque (
  id INT AUTO_INCREMENT PRIMARY KEY,
  pago_id INT DEFAULT 0,
  importe DECIMAL(15,2) DEFAULT 0,
  banco VARCHAR(100) DEFAULT '',
  fecha_emision DATETIME NULL,
  nro_cheque VARCHAR(50) DEFAULT '',
  pertenece VARCHAR(150) DEFAULT '',
  vencimiento DATETIME NULL
);

CREATE TABLE cheque_movimiento (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cheque_id INT DEFAULT 0,
  movimiento_estado_id INT DEFAULT 0,
  sucursal_id INT DEFAULT 0,
  pago_id INT DEFAULT 0,
  pago_prov_id INT DEFAULT 0,
  libro_diario_id INT DEFAULT 0,
  KEY ix_cheque_movimiento_cheque (cheque_id)
);

CREATE TABLE cix_Cuenta (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(150) DEFAULT ''
);

-- id = the id of its entidad row (entidad_id = id).
CREATE TABLE cliente (
  id INT AUTO_INCREMENT PRIMARY KEY,
  entidad_id INT DEFAULT 0,
  usuario_id INT DEFAULT 0,
  bloqueado TINYINT(1) DEFAULT 0,
  motivo_bloqueo VARCHAR(255) DEFAULT ''
);

CREATE TABLE cliente_categoria (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  padre_id INT DEFAULT 0,
  adicionales TEXT
);

CREATE TABLE cliente_cliente_cat (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cliente_id INT DEFAULT 0,
  cliente_cat_id INT DEFAULT 0,
  KEY ix_cliente_cliente_cat_cliente (cliente_id)
);

CREATE TABLE cliente_sucursal (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cliente_id INT DEFAULT 0,
  localidad_id INT DEFAULT 0,
  punto VARCHAR(255) DEFAULT '',
  KEY ix_cliente_sucursal_cliente (cliente_id)
);

CREATE TABLE combo (
  id INT AUTO_INCREMENT PRIMARY KEY,
  producto_id INT DEFAULT 0,
  KEY ix_combo_producto (producto_id)
);

CREATE TABLE comunicacion (
  id INT AUTO_INCREMENT PRIMARY KEY,
  comunicacion_cat_id INT DEFAULT 0,
  comunicacion_estado_id INT DEFAULT 0,
  entidad_id INT DEFAULT 0
);

CREATE TABLE comunicacion_cat (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  tipo VARCHAR(50) DEFAULT ''
);

CREATE TABLE comunicacion_estado (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(50) DEFAULT ''
);

CREATE TABLE comunicacion_linea (
  id INT AUTO_INCREMENT PRIMARY KEY,
  comunicacion_id INT DEFAULT 0,
  observaciones TEXT,
  fechahora DATETIME NULL,
  entidad_id INT DEFAULT 0,
  usuario_id INT DEFAULT 0,
  motivo_id INT DEFAULT 0,
  valoracion VARCHAR(50) DEFAULT ''
);

CREATE TABLE costo_material (
  id INT AUTO_INCREMENT PRIMARY KEY,
  producto_stk_id INT DEFAULT 0,
  KEY ix_costo_material_producto_stk (producto_stk_id)
);

-- observaciones and caracteristica_id take NULL (the batch insert of credit notes stores them so).
CREATE TABLE cred_deb (
  id INT AUTO_INCREMENT PRIMARY KEY,
  observaciones VARCHAR(200) NULL DEFAULT '',
  cred_deb_linea_id INT DEFAULT 0,
  factura_linea_id INT DEFAULT 0,
  caracteristica_id INT NULL DEFAULT NULL,
  KEY ix_cred_deb_factura_linea (factura_linea_id),
  KEY ix_cred_deb_cred_deb_linea (cred_deb_linea_id)
);

CREATE TABLE cuenta (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuenta_clasificacion_id INT DEFAULT 0
);

CREATE TABLE deposito (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  descripcion VARCHAR(255) DEFAULT '',
  sector_id INT DEFAULT 0,
  nro_deposito INT DEFAULT 0
);

-- permiso: '' (permissions not used), 'LECTURA' or 'ESCRITURA'.
CREATE TABLE deposito_entidad (
  id INT AUTO_INCREMENT PRIMARY KEY,
  entidad_id INT DEFAULT 0,
  deposito_id INT DEFAULT 0,
  permiso VARCHAR(20) DEFAULT '',
  KEY ix_deposito_entidad_entidad (entidad_id)
);

CREATE TABLE empresa (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(150) DEFAULT '',
  condicion_iva VARCHAR(50) DEFAULT ''
);

CREATE TABLE entidad (
  id INT AUTO_INCREMENT PRIMARY KEY,
  ApeyNom VARCHAR(150) DEFAULT '',
  legajo VARCHAR(50) DEFAULT '',
  domicilio VARCHAR(255) DEFAULT '',
  nro_documento VARCHAR(20) DEFAULT '',
  cuil VARCHAR(20) DEFAULT '',
  iva VARCHAR(50) DEFAULT '',
  localidad_id INT DEFAULT 0,
  telefono VARCHAR(50) DEFAULT '',
  celular VARCHAR(50) DEFAULT ''
);

CREATE TABLE entidad_cuenta (
  id INT AUTO_INCREMENT PRIMARY KEY,
  entidad_id INT DEFAULT 0,
  cbu VARCHAR(30) DEFAULT '',
  KEY ix_entidad_cuenta_entidad (entidad_id)
);

CREATE TABLE factura (
  id INT AUTO_INCREMENT PRIMARY KEY,
  tipo_factura VARCHAR(30) DEFAULT '',
  tipo VARCHAR(2) DEFAULT '',
  nro_factura VARCHAR(20) DEFAULT '',
  fecha DATETIME NULL,
  vencimiento DATETIME NULL,
  entidad_id INT DEFAULT 0,
  usuario_id INT DEFAULT 0,
  sucursal_id INT DEFAULT 0,
  pto_vta_id INT DEFAULT 0,
  prefactura_id INT DEFAULT 0,
  proceso_id INT DEFAULT 0,
  comunicacion_linea_id INT DEFAULT 0,
  conciliado TINYINT(1) DEFAULT 0,
  observacion TEXT,
  ticket_proforma VARCHAR(50) DEFAULT '',
  fe_request TEXT,
  fe_response TEXT,
  adicionales TEXT,
  KEY ix_factura_nro (nro_factura),
  KEY ix_factura_entidad (entidad_id),
  KEY ix_factura_pto_vta_fecha (pto_vta_id, fecha)
);

CREATE TABLE factura_linea (
  id INT AUTO_INCREMENT PRIMARY KEY,
  factura_id INT DEFAULT 0,
  producto_id INT DEFAULT 0,
  producto_stk_id INT DEFAULT 0,
  servicio_id INT DEFAULT 0,
  orden_id INT DEFAULT 0,
  promocion_linea_id INT DEFAULT 0,
  prefactura_linea_id INT DEFAULT 0,
  deposito_id INT DEFAULT 0,
  moneda_id INT DEFAULT 0,
  cantidad DECIMAL(15,3) DEFAULT 0,
  precio DECIMAL(15,2) DEFAULT 0,
  bonificacion DECIMAL(15,2) DEFAULT 0,
  descuento DECIMAL(15,2) DEFAULT 0,
  interes DECIMAL(15,2) DEFAULT 0,
  iva DECIMAL(6,2) DEFAULT 0,
  suntuario TINYINT(1) DEFAULT 0,
  descripcion VARCHAR(255) DEFAULT '',
  cod_bar VARCHAR(50) DEFAULT '',
  comprobante_item INT DEFAULT 0,
  adicionales TEXT,
  KEY ix_factura_linea_factura (factura_id)
);

CREATE TABLE factura_linea_precio (
  id INT AUTO_INCREMENT PRIMARY KEY,
  factura_linea_id INT DEFAULT 0,
  KEY ix_factura_linea_precio_linea (factura_linea_id)
);

CREATE TABLE fiscal_lote (
  id INT AUTO_INCREMENT PRIMARY KEY,
  usuario_id INT DEFAULT 0
);

-- adicionales: COMPROBANTE (e.g. FACTURA), PERMISOS (e.g. VENDEDOR).
CREATE TABLE forma_pago (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  tipo VARCHAR(50) DEFAULT '',
  aplicable VARCHAR(100) DEFAULT '',
  orden INT DEFAULT 0,
  moneda_id INT DEFAULT 0,
  cuenta_id INT DEFAULT 0,
  operacion_conciliada VARCHAR(2) DEFAULT '',
  adicionales TEXT
);

CREATE TABLE forma_pago_sucursal (
  id INT AUTO_INCREMENT PRIMARY KEY,
  forma_pago_id INT DEFAULT 0,
  sucursal_id INT DEFAULT 0
);

-- Towns: entidad.v_Ciudad reads the name by entidad.localidad_id.
CREATE TABLE localidad (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT ''
);

-- Entity tables libro_diario .. posnet (modEntities).

CREATE TABLE libro_diario (
  id INT AUTO_INCREMENT PRIMARY KEY,
  proceso_id INT DEFAULT 0,
  cuenta_id INT DEFAULT 0,
  entidad_id INT DEFAULT 0,
  moneda_id INT DEFAULT 0,
  fecha DATETIME NULL,
  vencimiento DATETIME NULL,
  debe DECIMAL(15,2) DEFAULT 0,
  haber DECIMAL(15,2) DEFAULT 0,
  comprobante VARCHAR(50) DEFAULT '',
  comprobante_item INT DEFAULT 0,
  cuota INT DEFAULT 0,
  cuotas INT DEFAULT 0,
  capital_cix_id INT DEFAULT 0,
  factura_linea_id INT DEFAULT 0,
  conciliado TINYINT(1) DEFAULT 0,
  observacion VARCHAR(255) DEFAULT '',
  KEY ix_libro_diario_cuota (entidad_id, cuenta_id, comprobante, cuota),
  KEY ix_libro_diario_proceso (proceso_id)
);

CREATE TABLE log (
  id INT AUTO_INCREMENT PRIMARY KEY,
  accion VARCHAR(100) DEFAULT '',
  tabla VARCHAR(64) DEFAULT '',
  registro_id INT DEFAULT 0,
  log TEXT,
  usuario_id INT DEFAULT 0,
  fechahora DATETIME NULL,
  adicionales TEXT
);

CREATE TABLE lote (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nro_lote INT DEFAULT 0
);

CREATE TABLE moneda (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(50) DEFAULT '',
  simbolo VARCHAR(10) DEFAULT '',
  cotizacion DECIMAL(15,4) DEFAULT 1
);

CREATE TABLE motivo (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  motivo_padre_id INT DEFAULT 0,
  descripcion VARCHAR(255) DEFAULT ''
);

-- estado, factura_id, orden_linea_id, remito_id and prefactura_id may hold NULL (the batch insert of
-- ClsFacturaVta.NotaCredito.vb writes NULL for empty values).
CREATE TABLE movimiento (
  id INT AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL DEFAULT CURRENT_TIMESTAMP,
  estado VARCHAR(30) DEFAULT '',
  producto_stk_id INT DEFAULT 0,
  deposito_id INT DEFAULT 0,
  usuario_id INT DEFAULT 0,
  factura_id INT DEFAULT 0,
  orden_linea_id INT DEFAULT 0,
  remito_id INT DEFAULT 0,
  prefactura_id INT DEFAULT 0,
  movimiento_estado_id INT DEFAULT 0,
  propio TINYINT(1) DEFAULT 0,
  KEY ix_movimiento_producto_stk (producto_stk_id),
  KEY ix_movimiento_prefactura (prefactura_id),
  KEY ix_movimiento_factura (factura_id)
);

CREATE TABLE movimiento_comprobante (
  id INT AUTO_INCREMENT PRIMARY KEY,
  pago_tarjeta_id INT DEFAULT 0,
  sucursal_id INT DEFAULT 0,
  usuario_id INT DEFAULT 0,
  movimiento_estado_id INT DEFAULT 0,
  proceso_id INT DEFAULT 0
);

CREATE TABLE movimiento_estado (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  tipo VARCHAR(20) DEFAULT ''
);

CREATE TABLE orden (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nro_orden VARCHAR(20) DEFAULT '',
  entidad_id INT DEFAULT 0,
  recibo_id INT DEFAULT 0,
  facturada TINYINT(1) DEFAULT 0
);

CREATE TABLE orden_entrega (
  id INT AUTO_INCREMENT PRIMARY KEY,
  entidad_id INT DEFAULT 0,
  nro_factura VARCHAR(20) DEFAULT '',
  usuario_id INT DEFAULT 0,
  nro_orden VARCHAR(20) DEFAULT '',
  sucursal_id INT DEFAULT 0,
  fechahora DATETIME NULL,
  fecha_entrega DATETIME NULL,
  tipo VARCHAR(30) DEFAULT '',
  estado VARCHAR(30) DEFAULT '',
  anulada DATETIME NULL,
  cerrada TINYINT(1) DEFAULT 0
);

CREATE TABLE orden_entrega_linea (
  id INT AUTO_INCREMENT PRIMARY KEY,
  orden_entrega_id INT DEFAULT 0,
  factura_linea_id INT DEFAULT 0,
  producto_id INT DEFAULT 0,
  deposito_id INT DEFAULT 0,
  cantidad DECIMAL(15,4) DEFAULT 0,
  cod_bar VARCHAR(50) DEFAULT '',
  descripcion VARCHAR(255) DEFAULT '',
  tipo_entrega VARCHAR(50) DEFAULT '',
  fecha_entrega DATETIME NULL,
  anulada DATETIME NULL,
  KEY ix_oel_factura_linea (factura_linea_id),
  KEY ix_oel_orden_entrega (orden_entrega_id)
);

CREATE TABLE orden_entrega_retiro_linea (
  id INT AUTO_INCREMENT PRIMARY KEY,
  orden_entrega_linea_id INT DEFAULT 0,
  cantidad DECIMAL(15,4) DEFAULT 0,
  fechahora DATETIME NULL,
  anulada DATETIME NULL
);

CREATE TABLE orden_linea (
  id INT AUTO_INCREMENT PRIMARY KEY,
  orden_id INT DEFAULT 0,
  comunicacion_linea_id INT DEFAULT 0,
  descripcion VARCHAR(255) DEFAULT '',
  precio DECIMAL(15,2) DEFAULT 0
);

CREATE TABLE pago (
  id INT AUTO_INCREMENT PRIMARY KEY,
  forma_pago_id INT DEFAULT 0,
  importe DECIMAL(15,2) DEFAULT 0,
  anulado TINYINT(1) DEFAULT 0,
  vuelto TINYINT(1) DEFAULT 0,
  factura_id INT DEFAULT 0,
  recibo_id INT DEFAULT 0,
  proceso_id INT DEFAULT 0,
  KEY ix_pago_factura (factura_id),
  KEY ix_pago_recibo (recibo_id)
);

CREATE TABLE pago_ctacte (
  id INT AUTO_INCREMENT PRIMARY KEY,
  pago_id INT DEFAULT 0,
  cuotas INT DEFAULT 0,
  vencimiento DATETIME NULL,
  interes DECIMAL(9,4) DEFAULT 0,
  KEY ix_pago_ctacte_pago (pago_id)
);

CREATE TABLE pago_cuenta (
  id INT AUTO_INCREMENT PRIMARY KEY,
  pago_id INT DEFAULT 0,
  fechahora DATETIME NULL,
  nro_referencia VARCHAR(100) DEFAULT '',
  KEY ix_pago_cuenta_pago (pago_id)
);

CREATE TABLE pago_retencion (
  id INT AUTO_INCREMENT PRIMARY KEY,
  pago_id INT DEFAULT 0,
  retencion_id INT DEFAULT 0,
  nro_retencion VARCHAR(50) DEFAULT '',
  importe_neto DECIMAL(15,2) DEFAULT 0,
  KEY ix_pago_retencion_pago (pago_id)
);

CREATE TABLE retencion (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT ''
);

CREATE TABLE pago_tarjeta (
  id INT AUTO_INCREMENT PRIMARY KEY,
  pago_id INT DEFAULT 0,
  pago_tarjeta_id INT DEFAULT 0,
  cuotas INT DEFAULT 0,
  cupon INT DEFAULT 0,
  lote INT DEFAULT 0,
  lote_id INT DEFAULT 0,
  fecha DATETIME NULL,
  vencimiento DATETIME NULL,
  tarjeta_cobro_id INT DEFAULT 0,
  tarjeta_banco_id INT DEFAULT 0,
  tarjeta_promocion_id INT DEFAULT 0,
  conciliado TINYINT(1) DEFAULT 0,
  controlado TINYINT(1) DEFAULT 0,
  porcentaje_comercio DECIMAL(9,4) DEFAULT 0,
  porcentaje_banco DECIMAL(9,4) DEFAULT 0,
  porcentaje_tarjeta DECIMAL(9,4) DEFAULT 0,
  tope_cliente DECIMAL(15,2) DEFAULT 0,
  KEY ix_pago_tarjeta_pago (pago_id),
  KEY ix_pago_tarjeta_cupon (lote_id, cupon)
);

-- valor NULL means "no value": GetValor then returns Nothing (a setting created with a default of Nothing).
CREATE TABLE parametro (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  valor TEXT NULL,
  descripcion VARCHAR(255) DEFAULT '',
  sucursal_id INT DEFAULT 0,
  acceso INT DEFAULT 0,
  modulo VARCHAR(100) DEFAULT '',
  KEY ix_parametro_nombre (nombre, sucursal_id)
);

CREATE TABLE planes_financiacion (
  id INT AUTO_INCREMENT PRIMARY KEY,
  empresa_id INT DEFAULT 0,
  cuota INT DEFAULT 0,
  interes DECIMAL(9,4) DEFAULT 0
);

CREATE TABLE posnet (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT ''
);

-- Entity tables of modEntities, part 3 (precheque .. usuario_sucursal).

CREATE TABLE precheque (
  id INT AUTO_INCREMENT PRIMARY KEY,
  importe DECIMAL(15,2) DEFAULT 0,
  banco VARCHAR(100) DEFAULT '',
  fecha_emision DATETIME NULL,
  nro_cheque VARCHAR(50) DEFAULT '',
  pertenece VARCHAR(150) DEFAULT '',
  vencimiento DATETIME NULL,
  pago_prov_id INT DEFAULT 0,
  pago_id INT DEFAULT 0
);

CREATE TABLE prefactura (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nro_prefactura VARCHAR(20) DEFAULT '',
  fecha DATETIME NULL,
  entidad_id INT DEFAULT 0,
  tipo_factura VARCHAR(30) DEFAULT '',
  ticket_proforma VARCHAR(50) DEFAULT '',
  observaciones TEXT,
  usuario_id INT DEFAULT 0,
  usuario_registra_id INT DEFAULT 0,
  sucursal_id INT DEFAULT 0,
  baja TINYINT(1) DEFAULT 0,
  comunicacion_linea_id INT DEFAULT 0,
  factura_id INT DEFAULT 0,
  adicionales TEXT
);

CREATE TABLE prefactura_impuesto (
  id INT AUTO_INCREMENT PRIMARY KEY,
  prefactura_id INT DEFAULT 0,
  impuesto_id INT DEFAULT 0,
  importe DECIMAL(15,2) DEFAULT 0
);

CREATE TABLE prefactura_linea (
  id INT AUTO_INCREMENT PRIMARY KEY,
  prefactura_id INT DEFAULT 0,
  cantidad DECIMAL(15,4) DEFAULT 0,
  descripcion VARCHAR(255) DEFAULT '',
  precio DECIMAL(15,2) DEFAULT 0,
  bonificacion DECIMAL(15,2) DEFAULT 0,
  iva DECIMAL(7,3) DEFAULT 0,
  suntuario TINYINT(1) DEFAULT 0,
  cod_bar VARCHAR(50) DEFAULT '',
  producto_stk_id INT DEFAULT 0,
  producto_id INT DEFAULT 0,
  servicio_id INT DEFAULT 0,
  promocion_linea_id INT DEFAULT 0,
  deposito_id INT DEFAULT 0,
  orden_id INT DEFAULT 0,
  orden_entrega_linea_id INT DEFAULT 0
);

CREATE TABLE prefactura_pago (
  id INT AUTO_INCREMENT PRIMARY KEY,
  importe DECIMAL(15,2) DEFAULT 0,
  forma_pago_id INT DEFAULT 0,
  anulado TINYINT(1) DEFAULT 0,
  prefactura_id INT DEFAULT 0
);

CREATE TABLE preorden_entrega_linea (
  id INT AUTO_INCREMENT PRIMARY KEY,
  prefactura_linea_id INT DEFAULT 0,
  cantidad DECIMAL(15,4) DEFAULT 0,
  cod_bar VARCHAR(50) DEFAULT '',
  deposito_id INT DEFAULT 0,
  descripcion VARCHAR(255) DEFAULT '',
  producto_id INT DEFAULT 0,
  tipo_entrega VARCHAR(50) DEFAULT ''
);

CREATE TABLE prepago_ctacte (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cuotas INT DEFAULT 0,
  interes DECIMAL(9,4) DEFAULT 0,
  vencimiento DATETIME NULL,
  pago_id INT DEFAULT 0
);

CREATE TABLE prepago_tarjeta (
  id INT AUTO_INCREMENT PRIMARY KEY,
  cupon INT DEFAULT 0,
  lote INT DEFAULT 0,
  cuotas INT DEFAULT 0,
  conciliado TINYINT(1) DEFAULT 0,
  fecha DATETIME NULL,
  vencimiento DATETIME NULL,
  controlado TINYINT(1) DEFAULT 0,
  porcentaje_comercio DECIMAL(9,4) DEFAULT 0,
  porcentaje_banco DECIMAL(9,4) DEFAULT 0,
  porcentaje_tarjeta DECIMAL(9,4) DEFAULT 0,
  tope_cliente DECIMAL(15,2) DEFAULT 0,
  pago_id INT DEFAULT 0,
  lote_id INT DEFAULT 0,
  tarjeta_cobro_id INT DEFAULT 0,
  tarjeta_banco_id INT DEFAULT 0,
  tarjeta_promocion_id INT DEFAULT 0
);

CREATE TABLE presupuesto (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nro_presupuesto VARCHAR(20) DEFAULT '',
  fecha DATETIME NULL,
  entidad_id INT DEFAULT 0,
  sucursal_id INT DEFAULT 0,
  usuario_id INT DEFAULT 0,
  observaciones TEXT,
  total DECIMAL(15,2) DEFAULT 0
);

CREATE TABLE proceso (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  comprobante VARCHAR(100) DEFAULT '',
  fechahora DATETIME NULL,
  fecha_operacion DATETIME NULL,
  sucursal_id INT DEFAULT 0,
  usuario_id INT DEFAULT 0,
  observacion TEXT
);

CREATE TABLE producto (
  id INT AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(255) DEFAULT '',
  cod_bar VARCHAR(50) DEFAULT '',
  es_producto_stk TINYINT(1) DEFAULT 0,
  adicionales TEXT
);

CREATE TABLE producto_calculo (
  id INT AUTO_INCREMENT PRIMARY KEY,
  producto_id INT DEFAULT 0,
  empresa_id INT DEFAULT 0,
  fecha DATETIME NULL,
  precio_vta DECIMAL(15,2) DEFAULT 0,
  iva DECIMAL(7,3) DEFAULT 0
);

CREATE TABLE producto_foto (
  id INT AUTO_INCREMENT PRIMARY KEY,
  producto_id INT DEFAULT 0,
  foto MEDIUMBLOB NULL
);

CREATE TABLE producto_stk (
  id INT AUTO_INCREMENT PRIMARY KEY,
  producto_id INT DEFAULT 0,
  rubro_id INT DEFAULT 0,
  precio DECIMAL(15,2) DEFAULT 0,
  costo DECIMAL(15,2) DEFAULT 0,
  utilidad DECIMAL(9,4) DEFAULT 0,
  iva DECIMAL(7,3) DEFAULT 0,
  vendido TINYINT(1) DEFAULT 0,
  propio TINYINT(1) DEFAULT 0,
  conciliado TINYINT(1) DEFAULT 0,
  suntuario TINYINT(1) DEFAULT 0,
  factura_linea_id INT NULL DEFAULT 0,
  proveedor_id INT NULL DEFAULT 0
);

CREATE TABLE promocion_linea (
  id INT AUTO_INCREMENT PRIMARY KEY,
  promocion_id INT DEFAULT 0,
  tipo VARCHAR(20) DEFAULT '',
  descuento DECIMAL(15,2) DEFAULT 0,
  descripcion VARCHAR(255) DEFAULT ''
);

CREATE TABLE propiedad_producto (
  id INT AUTO_INCREMENT PRIMARY KEY,
  producto_id INT DEFAULT 0,
  nombre VARCHAR(100) DEFAULT '',
  valor VARCHAR(255) DEFAULT ''
);

CREATE TABLE pto_vta (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nro INT DEFAULT 0,
  nombre VARCHAR(100) DEFAULT '',
  sucursal_id INT DEFAULT 0,
  conciliado TINYINT(1) DEFAULT 0,
  tipos_fact_comprobantes TEXT
);

CREATE TABLE pto_vta_fiscal (
  id INT AUTO_INCREMENT PRIMARY KEY,
  pto_vta_id INT DEFAULT 0,
  modelo VARCHAR(100) DEFAULT ''
);

CREATE TABLE recibo (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nro_recibo VARCHAR(20) DEFAULT '',
  fechahora DATETIME NULL,
  proceso_id INT DEFAULT 0,
  cliente_id INT DEFAULT 0,
  sucursal_id INT DEFAULT 0,
  usuario_id INT DEFAULT 0,
  pto_vta_id INT DEFAULT 0,
  tipo VARCHAR(5) DEFAULT '',
  tipo_recibo VARCHAR(30) DEFAULT '',
  conciliado TINYINT(1) DEFAULT 0,
  observaciones TEXT
);

CREATE TABLE recibo_linea (
  id INT AUTO_INCREMENT PRIMARY KEY,
  recibo_id INT DEFAULT 0,
  cuenta_id INT DEFAULT 0,
  importe DECIMAL(15,2) DEFAULT 0,
  vencimiento DATETIME NULL,
  cuota INT DEFAULT 0,
  comprobante VARCHAR(50) DEFAULT ''
);

CREATE TABLE remito (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nro_remito VARCHAR(20) DEFAULT '',
  fecha DATETIME NULL,
  entidad_id INT DEFAULT 0,
  sucursal_id INT DEFAULT 0,
  deposito_id INT DEFAULT 0,
  usuario_id INT DEFAULT 0,
  factura_id INT DEFAULT 0,
  conciliado TINYINT(1) DEFAULT 0,
  anulado TINYINT(1) DEFAULT 0,
  observaciones TEXT
);

CREATE TABLE remito_linea (
  id INT AUTO_INCREMENT PRIMARY KEY,
  remito_id INT DEFAULT 0,
  factura_linea_id INT DEFAULT 0,
  producto_id INT DEFAULT 0,
  descripcion VARCHAR(255) DEFAULT '',
  cantidad DECIMAL(15,4) DEFAULT 0
);

CREATE TABLE rol (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  adicionales TEXT
);

CREATE TABLE rubro (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  rubro_padre_id INT DEFAULT 0
);

CREATE TABLE sector (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  sucursal_id INT DEFAULT 0
);

CREATE TABLE servicio (
  id INT AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(255) DEFAULT '',
  tipo VARCHAR(50) DEFAULT '',
  importe DECIMAL(15,2) DEFAULT 0,
  iva DECIMAL(7,3) DEFAULT 0
);

CREATE TABLE sucursal (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nro INT DEFAULT 0,
  nombre VARCHAR(100) DEFAULT '',
  empresa_id INT DEFAULT 0
);

CREATE TABLE tarea (
  id INT AUTO_INCREMENT PRIMARY KEY,
  fecha_hora DATETIME NULL,
  fecha_hora_fin DATETIME NULL,
  fecha_hora_tarea DATETIME NULL,
  telefono_contacto VARCHAR(100) DEFAULT '',
  entidad_id INT DEFAULT 0,
  descripcion TEXT,
  comunicacion_linea_id INT DEFAULT 0,
  usuario_id_registro INT DEFAULT 0,
  usuario_id_responsable INT DEFAULT 0,
  tarea_categoria_id INT DEFAULT 0,
  estado VARCHAR(30) DEFAULT ''
);

CREATE TABLE tarea_categoria (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  descripcion VARCHAR(255) DEFAULT ''
);

CREATE TABLE tarjeta (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  cuenta_id INT DEFAULT 0
);

CREATE TABLE tarjeta_cobro (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  tarjeta_id INT DEFAULT 0
);

CREATE TABLE usuario (
  id INT AUTO_INCREMENT PRIMARY KEY,
  entidad_id INT DEFAULT 0
);

CREATE TABLE usuario_rol (
  id INT AUTO_INCREMENT PRIMARY KEY,
  usuario_id INT DEFAULT 0,
  rol_id INT DEFAULT 0
);

CREATE TABLE usuario_sucursal (
  id INT AUTO_INCREMENT PRIMARY KEY,
  usuario_id INT DEFAULT 0,
  sucursal_id INT DEFAULT 0
);

-- Tables of the sales module (modVentas).

CREATE TABLE promocion (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  producto_id INT DEFAULT 0,
  fecha_desde DATETIME NULL,
  fecha_hasta DATETIME NULL
);

-- Tables added for modTesoreria and modStock (their dialogs).

CREATE TABLE combo_producto (
  id INT AUTO_INCREMENT PRIMARY KEY,
  combo_id INT DEFAULT 0,
  producto_id INT DEFAULT 0,
  cantidad DECIMAL(18,4) DEFAULT 0
);

-- Tables of permissions (modPermisos), of the electronic-authorization stand-in (stubs/modAutorizacionFE),
-- and the sales block of a customer (modEntidad.ClsCliente.EstaBloqueado).

CREATE TABLE permiso (
  id INT AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) DEFAULT '',
  descripcion VARCHAR(255) DEFAULT ''
);

CREATE TABLE rol_permiso (
  id INT AUTO_INCREMENT PRIMARY KEY,
  rol_id INT DEFAULT 0,
  permiso_id INT DEFAULT 0
);

-- Stand-in only: last number authorized per point of sale and letter.
CREATE TABLE fe_numeracion (
  id INT AUTO_INCREMENT PRIMARY KEY,
  pto_vta INT DEFAULT 0,
  tipo VARCHAR(2) DEFAULT '',
  ultimo_nro INT DEFAULT 0
);

