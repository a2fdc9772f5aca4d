-- The shop's database for the wholesale bill print: the tables that the print reads, the two
-- stored procedures that it calls, and sample data (store 1, its customers and bills).

CREATE TABLE client_setup (
    client_name varchar(100) NOT NULL
);

CREATE TABLE store (
    store_code integer PRIMARY KEY,
    store_brand_name varchar(100),
    address1 varchar(100),
    address2 varchar(100),
    address3 varchar(100),
    pincode varchar(10),
    city_name varchar(50),
    landline varchar(20),
    mobile varchar(20),
    fax varchar(20),
    email varchar(100),
    tin_number varchar(20),
    cst_number varchar(20)
);

CREATE TABLE store_option (
    store_code integer NOT NULL REFERENCES store,
    option_type integer NOT NULL,
    option_number integer NOT NULL,
    param_key varchar(50) NOT NULL,
    option_value varchar(100) NOT NULL,
    PRIMARY KEY (store_code, option_type, option_number),
    UNIQUE (store_code, param_key)
);

CREATE TABLE customer (
    customer_code varchar(20) PRIMARY KEY,
    customer_name varchar(100) NOT NULL,
    ca_address1 varchar(100),
    ca_address2 varchar(100),
    ca_address3 varchar(100),
    ca_pincode varchar(10),
    ca_city_name varchar(50),
    ca_landline varchar(20),
    ca_mobile varchar(20),
    tin_number varchar(20),
    cst_number varchar(20)
);

CREATE TABLE product (
    product_code varchar(20) PRIMARY KEY,
    product_name varchar(100) NOT NULL,
    alternate_product_codes varchar(50) NOT NULL,
    garment_type_desc varchar(50) NOT NULL,
    chapter_number varchar(20)
);

-- trans_id 1 is a sale, 2 a sales return; transaction_validity 1 marks a cancelled bill.
CREATE TABLE ws_bill_header (
    store_code integer NOT NULL REFERENCES store,
    bill_date date NOT NULL,
    bill_series varchar(10) NOT NULL,
    bill_number integer NOT NULL,
    trans_id integer NOT NULL,
    customer_code varchar(20) NOT NULL REFERENCES customer,
    transaction_validity integer NOT NULL DEFAULT 0,
    transport varchar(50),
    lr_number varchar(20),
    lr_date date,
    area_name varchar(50),
    doc_by varchar(50),
    bank varchar(50),
    agent_name varchar(50),
    ttl_mrp_value numeric(12,2),
    discount_percentage numeric,
    discount_amount numeric(12,2),
    tax_description varchar(50),
    ttl_tngst_amount numeric(12,2),
    grand_total numeric(12,2) NOT NULL,
    ttl_quantity integer NOT NULL,
    remarks varchar(200),
    accessable_value numeric(12,2) NOT NULL,
    cenvat numeric(12,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (store_code, bill_date, bill_series, bill_number)
);

CREATE TABLE ws_bill_line (
    store_code integer NOT NULL,
    bill_date date NOT NULL,
    bill_series varchar(10) NOT NULL,
    bill_number integer NOT NULL,
    line_number integer NOT NULL,
    product_code varchar(20) NOT NULL REFERENCES product,
    size_desc varchar(10) NOT NULL,
    quantity integer NOT NULL,
    amount numeric(12,2) NOT NULL,
    PRIMARY KEY (store_code, bill_date, bill_series, bill_number, line_number),
    FOREIGN KEY (store_code, bill_date, bill_series, bill_number) REFERENCES ws_bill_header ON DELETE CASCADE
);

-- <StoreDetails><Store .../></StoreDetails>, every attribute present; a message for no store.
CREATE FUNCTION ssp_GetStoreDetails4PrintOut(p_store_code integer) RETURNS text
LANGUAGE sql STABLE AS $$
    SELECT coalesce((
        SELECT xmlelement(name "StoreDetails", xmlelement(name "Store", xmlattributes(
            coalesce(city_name, '') AS "CityName", coalesce(store_brand_name, '') AS "StoreBrandName",
            coalesce(address1, '') AS "Address1", coalesce(address2, '') AS "Address2",
            coalesce(address3, '') AS "Address3", coalesce(pincode, '') AS "Pincode",
            coalesce(landline, '') AS "LandLine", coalesce(mobile, '') AS "Mobile", coalesce(fax, '') AS "Fax",
            coalesce(email, '') AS "Email", coalesce(tin_number, '') AS "TINNumber",
            coalesce(cst_number, '') AS "CSTNumber")))::text
        FROM store WHERE store_code = p_store_code),
        'No store ' || p_store_code)
$$;

-- <CustomerDetails><Customer .../></CustomerDetails>, every attribute present; a message for no
-- customer.
CREATE FUNCTION ssp_GetCustomerDetails4PrintOut(p_customer_code text) RETURNS text
LANGUAGE sql STABLE AS $$
    SELECT coalesce((
        SELECT xmlelement(name "CustomerDetails", xmlelement(name "Customer", xmlattributes(
            customer_name AS "CustomerName", coalesce(ca_address1, '') AS "CAAddress1",
            coalesce(ca_address2, '') AS "CAAddress2", coalesce(ca_address3, '') AS "CAAddress3",
            coalesce(ca_pincode, '') AS "CAPinCode", coalesce(ca_city_name, '') AS "CACityName",
            coalesce(ca_landline, '') AS "CALandLine", coalesce(ca_mobile, '') AS "CAMobile",
            coalesce(tin_number, '') AS "TINNumber", coalesce(cst_number, '') AS "CSTNumber")))::text
        FROM customer WHERE customer_code = p_customer_code),
        'No customer ' || p_customer_code)
$$;

-- Sample data.
INSERT INTO client_setup VALUES ('Mirevio & Sons Garments');

INSERT INTO store VALUES
    (1, 'GALVONEX', '14 Mill Road', 'Kumaran Nagar', 'Tiruppur', '641604', 'Tiruppur',
     '0421-2201234', '9843012345', '', 'sales@galvonex.example', '33761234567', '1023456');

-- PricePrecision: decimals of the printed amounts; 118: 1 draws a watermark on cancelled bills;
-- 119: the watermark's text.
INSERT INTO store_option VALUES
    (1, 1, 100, 'PricePrecision', '2'),
    (1, 1, 118, 'ShowCancelWatermark', '1'),
    (1, 1, 119, 'CancelWatermarkText', 'Cancelled');

INSERT INTO customer VALUES
    ('C001', 'Sree Lakshmi Textiles', '22 Big Bazaar Street', 'Town Hall', '', '641001', 'Coimbatore',
     '0422-2390011', '9442012345', '33112233445', ''),
    ('C002', 'Ravi Readymades', 'Ravi Readymades', '5 Market Lane', 'Gandhi Road', '620008', 'Tiruchirappalli',
     '', '9790054321', '', '');

INSERT INTO product VALUES
    ('P101', 'Formal Shirt Full Sleeve', 'GX-101', 'Shirt', '6205'),
    ('P202', 'Round Neck T-Shirt', 'GX-202', 'T-Shirt', '6109'),
    ('P303', 'Cotton Trouser', 'GX-303', 'Trouser', '6203'),
    ('P404', 'Casual Shirt', 'GX-404', 'Shirt', '6205');

INSERT INTO ws_bill_header VALUES
    (1, '2017-02-16', 'GRG', 163, 1, 'C001', 0, 'KPN Parcel Service', 'LR4521', '2017-02-17', 'Coimbatore',
     'Direct', 'Indian Bank, Coimbatore', 'Murugan', 6493.50, 10, 649.35, 'VAT 5%', 292.21, 6136.36, 14,
     'Goods once sold will not be taken back', 5844.15, 0),
    (1, '2017-03-02', 'GRG', 170, 2, 'C002', 1, '', '', NULL, 'Tiruchirappalli',
     '', '', '', 2520.00, NULL, NULL, 'VAT 5%', 126.00, 2646.00, 5, '', 2520.00, 0);

INSERT INTO ws_bill_line VALUES
    (1, '2017-02-16', 'GRG', 163, 1, 'P101', '40', 3, 499.50),
    (1, '2017-02-16', 'GRG', 163, 2, 'P202', 'M', 5, 299.00),
    (1, '2017-02-16', 'GRG', 163, 3, 'P101', '30', 2, 450.00),
    (1, '2017-02-16', 'GRG', 163, 4, 'P303', '38', 4, 650.00),
    (1, '2017-03-02', 'GRG', 170, 1, 'P404', '42', 2, 540.00),
    (1, '2017-03-02', 'GRG', 170, 2, 'P404', 'L', 3, 480.00);
