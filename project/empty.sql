-- bfwz/Empty.db, the blank database that 初始化数据 copies over storage.db: storage.sql without goods, stock and documents.
DELETE FROM 库存商品; DELETE FROM 库存; DELETE FROM 出入库; DELETE FROM 出入库明细;
DELETE FROM 库存调拨; DELETE FROM 调拨明细; DELETE FROM 库存盘点; DELETE FROM 盘点明细;
