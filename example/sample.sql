-- Sample rows for the example: batch 5001 to ship, batch 6001 (a UPS and a FedEx shipment) to cancel.
INSERT INTO XCARRIER_DIMENSION (DIMENSION_ID, WEIGHT, LENGTH, WIDTH, HEIGHT) VALUES (10, 2.5, 12, 10, 8)
GO
INSERT INTO XCARRIER_BATCH_SHIPMENTS (ID, BatchNo, PLANT_ID, Carrier, Service, Tracking_No, Status, SHIPDATE, ECS_SHIPPINGNO, SHIPTOCOMPANY, SHIPTOCONTACT,
    SHIPTOADDRESSLINE1, SHIPTOADDRESSLINE2, SHIPTOCITY, SHIPTOSTATE, SHIPTOZIPCODE, DIMENSION_ID, PO, [S# O# #]) VALUES
    (1, '5001', 'P01', 'UPS', 'UPS Ground', '', 'Open', '2026-12-15 09:00:00', 'S-1', 'Acme Stores', 'Ann Lee', '1 Main St', 'Suite 2', 'Springfield', 'IL', '62701', 10, 'PO-1', 'SO-1'),
    (11, '6001', 'P01', 'UPS', 'UPS Ground', '1ZA1B2C3000901', 'Shipped', '2026-12-10 09:00:00', 'S-11', 'Acme Stores', 'Ann Lee', '1 Main St', '', 'Springfield', 'IL', '62701', 10, 'PO-11', 'SO-11'),
    (12, '6001', 'P01', 'FedEx', 'FedEx Ground', '794698765432', 'Shipped', '2026-12-10 09:00:00', 'S-12', 'Bolt Hardware', 'Raj Patel', '5 Elm Ave', '', 'Peoria', 'IL', '61602', 10, 'PO-12', 'SO-12')
GO
INSERT INTO XCARRIER_SERVICELEVEL (PLANT_ID, CARRIER, SERVICE_LEVEL_NAME, SERVICE_LEVEL_CODE) VALUES ('P01', 'UPS', 'UPS Ground', '03'), ('P01', 'FEDEX', 'FedEx Ground', '92')
GO
INSERT INTO XCARRIER_SUPPLIER_CARRIER VALUES ('S01', 'UPS', 'A1B2C3', 'shipper', 'sample-password', '', 'sample-access-token', 'sample-refresh-token')
GO
INSERT INTO XCARRIER_SUPPLIER_SHIPMENTS (SHIPPING_NUM, SHIPMENT_STATUS, STATUS_CODE, ACTIVE_SHIPMENT) VALUES ('S-11', 'Shipped', 'SHP', 1), ('S-12', 'Shipped', 'SHP', 1)
GO
