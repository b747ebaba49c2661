-- The branch database: the tables and columns that NorlaDor's SQL reads and writes.

create table pos_job_order_master (
    job_order_id int not null, branch_master_id int not null, company_master_id int not null,
    job_order_ref nvarchar(50), pos_shift_id int, job_order_mode_id int, job_order_status_id int,
    job_order_tran_amt decimal(18,3), job_order_service_charge decimal(18,3), job_order_discount decimal(18,3),
    job_order_amt decimal(18,3), emp_id int, job_order_alias nvarchar(100), job_order_comment nvarchar(500),
    customer_id int, address_id int, last_modifiy_emp_id int, last_modifiy_stamp datetime, stamp datetime,
    paid_status bit, cover int, pos_job_order_type_id int, modifiy_date datetime, emp_waiter_id int,
    drawer_branch_master_id int, fire bit, job_order_cost decimal(18,3), price_list_master_id int,
    vat_amt decimal(18,3), sales_date datetime, open_drawer_master_id int, sys_pos_id int,
    primary key (job_order_id, branch_master_id, company_master_id))

create table pos_job_order_mode_list (
    job_order_mode_id int primary key, job_order_mode_en_name nvarchar(100), job_order_mode_ar_name nvarchar(100))

create table hr_employee_master (emp_id int primary key, emp_name nvarchar(100))

create table pos_job_order_car_no_list (
    pos_job_order_car_id int primary key, job_order_id int, car_no nvarchar(50), job_order_ref nvarchar(50),
    branch_master_id int, company_master_id int, modifiy_date datetime)

create table pos_job_order_tran (
    job_order_tran_id int not null, branch_master_id int not null, company_master_id int not null,
    drawer_branch_master_id int not null, job_order_id int, item_master_id int, barcode_master_id int,
    barcode nvarchar(50), barcode_name nvarchar(100), qty decimal(18,3), unit_price decimal(18,3),
    line_discount decimal(18,3), unit_master_id int, job_order_tran_type_id int, job_order_tran_status_id int,
    emp_id int, price_list_master_id int, item_master_en_name nvarchar(100), item_master_ar_name nvarchar(100),
    net_price decimal(18,3), stnd_cost decimal(18,3), vat_amt decimal(18,3), printed bit,
    primary key (job_order_tran_id, branch_master_id, company_master_id, drawer_branch_master_id))

create table pos_job_order_modifiers (
    job_order_modifier_id int not null, branch_master_id int not null, company_master_id int not null,
    drawer_branch_master_id int not null, job_order_tran_id int, item_master_id int, barcode_master_id int,
    qty decimal(18,3), unit_price decimal(18,3), unit_master_id int, job_order_tran_type_id int,
    pos_modifier_alt_name nvarchar(100), item_master_en_name nvarchar(100), item_master_ar_name nvarchar(100),
    factor decimal(18,3), cost decimal(18,3), vat_amt decimal(18,3),
    primary key (job_order_modifier_id, branch_master_id, company_master_id, drawer_branch_master_id))

create table inv_unit_master (unit_master_id int primary key, unit_master_en_name nvarchar(50), unit_master_ar_name nvarchar(50))

create table inv_item_master (item_master_id int primary key, item_code nvarchar(50), modifire_group_id int, vat_mode int)

create table pos_kitchen_printer_master (
    pos_kitchen_printer_id int primary key, branch_master_id int, pos_kitchen_printer_path nvarchar(260))

create table pos_kitchen_printer_items (
    pos_kitchen_printer_id int not null, item_master_id int not null, branch_master_id int,
    primary key (pos_kitchen_printer_id, item_master_id))

create table sys_company_diagram (
    company_diagram_id int primary key, company_diagram_en_name nvarchar(100), company_diagram_ar_name nvarchar(100))

create table sys_section_component_master (
    section_component_id int primary key, company_diagram_id int,
    section_component_en_caption nvarchar(100), section_component_ar_caption nvarchar(100))

create table pos_book_master (
    book_master_id nvarchar(50) primary key, customer_id int, from_date datetime, to_date datetime,
    section_component_id int, guest_count int)

create table pos_job_order_book (
    book_master_id nvarchar(50) not null, job_order_id int not null, branch_master_id int not null, tran_id int,
    primary key (book_master_id, job_order_id, branch_master_id))

create table sys_branch_payment_type_master (
    branch_payment_type_id int primary key, branch_payment_type_en_name nvarchar(100),
    branch_payment_type_ar_name nvarchar(100), decimal int)

create table pos_job_order_payment (
    job_payment_id int not null, job_order_id int not null, branch_master_id int not null, company_master_id int not null,
    paid decimal(18,3), net_amt decimal(18,3), rounding decimal(18,3), pos_shift_id int, emp_id int,
    branch_payment_type_id int, acc_id int, journal_id int, assign_to int, payment_type_rate decimal(18,3),
    pos_job_order_type_id int, open_drawer_master_id int,
    primary key (job_payment_id, job_order_id, branch_master_id, company_master_id))

create table pos_job_order_payment_voucher (
    job_payment_id int not null, job_order_id int not null, branch_master_id int not null, voucher_no nvarchar(50),
    primary key (job_payment_id, job_order_id, branch_master_id))

create table pos_job_order_payment_customer (
    job_payment_id int not null, job_order_id int not null, branch_master_id int not null, customer_id int, card_ref nvarchar(50),
    primary key (job_payment_id, job_order_id, branch_master_id))

create table pos_job_order_payment_employee (
    job_order_id int not null, branch_master_id int not null, company_master_id int not null, emp_id int,
    primary key (job_order_id, branch_master_id, company_master_id))

create table sl_customer_master (
    customer_id int primary key, customer_name_en nvarchar(100), customer_name_ar nvarchar(100), cr_no nvarchar(50), member_ref nvarchar(50))

create table sys_member_master (
    member_ref nvarchar(50) primary key, member_en_name nvarchar(100), member_ar_name nvarchar(100),
    credit_limit decimal(18,3), discount_perc decimal(18,3), point_system bit, reservation_delay_time int)

create table sys_address_master (
    address_id int primary key, country_id int, city_id int, area_id int, block nvarchar(50), road nvarchar(50),
    building nvarchar(50), flat nvarchar(50), fax nvarchar(50), mobile nvarchar(50), phone nvarchar(50),
    email nvarchar(100), website nvarchar(100), other nvarchar(500), startdate datetime, end_date datetime,
    Saturday bit, Sunday bit, Monday bit, Tuesday bit, Wednesday bit, Thursday bit, Friday bit, duration int)

create table sys_country_master (country_id int primary key, country_en_name nvarchar(100), country_ar_name nvarchar(100))

create table sys_city_master (
    city_id int primary key, branch_master_id int, city_en_name nvarchar(100), city_ar_name nvarchar(100),
    srv_percentage decimal(18,3), srv_amount decimal(18,3))

create table sys_area_master (area_id int primary key, area_en_name nvarchar(100), area_ar_name nvarchar(100))

create table sys_branch_master (branch_master_id int primary key, company_master_id int, branch_master_en_name nvarchar(100))
